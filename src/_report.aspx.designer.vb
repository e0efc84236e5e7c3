Option Strict On
Option Explicit On

Partial Public Class Report

    '''<summary>
    '''reportStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reportStyles As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanReportHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanReportHeader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanExtraReportButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanExtraReportButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divReportRecords control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divReportRecords As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''EnableReportScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EnableReportScript As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
