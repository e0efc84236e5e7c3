Option Strict On
Option Explicit On

Partial Public Class Annotation

    '''<summary>
    '''divAnnotationWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divAnnotationWindow As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''annotationscript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents annotationscript As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
