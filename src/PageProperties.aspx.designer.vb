Partial Public Class PageProperties

    '''<summary>
    '''btnSavePageProperties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSavePageProperties As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''spanMenuPropertiesHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanMenuPropertiesHeader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtProp_PageName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_PageName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''tdProp_PageID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdProp_PageID As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdProp_PageType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdProp_PageType As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trProp_PageIcon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_PageIcon As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdProp_PageIcon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdProp_PageIcon As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trProp_FloorURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_FloorURL As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''divProp_UploadFloor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProp_UploadFloor As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtProp_FloorURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_FloorURL As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''trProp_FloorScale control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_FloorScale As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdFloorScaleValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdFloorScaleValue As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''divrangevalue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divrangevalue As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rngProp_FloorScale control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rngProp_FloorScale As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''trProp_FloorPanelTheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_FloorPanelTheme As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdProp_FloorPanelTheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdProp_FloorPanelTheme As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trProp_ReportSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_ReportSQL As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtProp_ReportSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_ReportSQL As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''trProp_ReportStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_ReportStyles As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtProp_ReportStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_ReportStyles As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''trProp_MapType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_MapType As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lstProp_MapType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstProp_MapType As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''trProp_MapZoom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_MapZoom As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtProp_MapZoom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_MapZoom As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''trProp_MapLatLng control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trProp_MapLatLng As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtProp_MapLatLng control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProp_MapLatLng As Global.System.Web.UI.HtmlControls.HtmlInputText
End Class
