Option Strict On
Option Explicit On


Partial Public Class FieldList
    
    '''<summary>
    '''lstFieldsCategory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstFieldsCategory As Global.System.Web.UI.HtmlControls.HtmlSelect
    
    '''<summary>
    '''divFieldList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divFieldList As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
