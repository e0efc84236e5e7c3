Option Strict On
Option Explicit On


Partial Public Class Tools_Reports

    '''<summary>
    '''ReportsHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportsHeading As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divSystemReportList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSystemReportList As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
