Partial Public Class Add

    '''<summary>
    '''lstAddReportTableList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAddReportTableList As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''lstAddListTypeList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAddListTypeList As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''lstBranchFloor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstBranchFloor As Global.System.Web.UI.HtmlControls.HtmlSelect
End Class
