Option Strict On
Option Explicit On


Partial Public Class Dialog_ProjectMenu

    '''<summary>
    '''MenuProjectName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MenuProjectName As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectMenuCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectMenuCopy As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectMenuLock control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectMenuLock As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectMenuUnLock control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectMenuUnLock As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtProjectMenuName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProjectMenuName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''spanProjectHostedAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanProjectHostedAccount As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
