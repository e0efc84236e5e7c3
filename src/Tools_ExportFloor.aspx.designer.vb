Option Strict On
Option Explicit On


Partial Public Class Tools_ExportFloor

    '''<summary>
    '''spanExportPDFHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanExportPDFHeader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divPDFSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divPDFSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divExportFloors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divExportFloors As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnExportPDF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExportPDF As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''btnExportJPG control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExportJPG As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''btnExporttoPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExporttoPrint As Global.System.Web.UI.HtmlControls.HtmlButton
End Class
