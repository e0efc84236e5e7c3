Option Strict On
Option Explicit On

Partial Public Class Tools_EditPanelsToolbar

    '''<summary>
    '''TogglePanels_employee_Container control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TogglePanels_employee_Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TogglePanels_asset_Container control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TogglePanels_asset_Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TogglePanels_desk_Container control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TogglePanels_desk_Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkAddPanel_employee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAddPanel_employee As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkAddPanel_asset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAddPanel_asset As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkAddPanel_desk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAddPanel_desk As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''imgDeletePanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgDeletePanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
