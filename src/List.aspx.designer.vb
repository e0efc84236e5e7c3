Option Strict On
Option Explicit On

Partial Public Class List

    '''<summary>
    '''imgListAddButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgListAddButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''imgListDeleteButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgListDeleteButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''imgListSearchButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgListSearchButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divListHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divListHeader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divListBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divListBody As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
