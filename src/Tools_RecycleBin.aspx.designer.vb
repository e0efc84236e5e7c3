Partial Public Class Tools_RecycleBin
    
    '''<summary>
    '''spanRestoreAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanRestoreAll As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''spanEmptyBin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanEmptyBin As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''divRecycleBinEmpty control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divRecycleBinEmpty As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''divRecycleBinTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divRecycleBinTable As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''tbodyRecycleBin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbodyRecycleBin As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
