<%@ Page AutoEventWireup="false" Inherits="ObbeLia.PageProperties" %>
<div class="modal-header">
    <h4 class="modal-title"><span id="spanMenuPropertiesHeader" runat="server">Page Properties</span></h4>
    <button id="btnSavePageProperties" runat="server" type="button" class="btn btn-success" onclick="SavePageProperties()">Save</button>
</div>
<div class="modal-body">
    <table class="PagePropertiesTable">
        <tr><td>Name</td><td><input id="txtProp_PageName" runat="server" type="text" autocomplete="off" onchange="PagePropertyChange('pagename')" /></td></tr>
        <tr><td>ID</td><td id="tdProp_PageID" runat="server"></td></tr>
        <tr><td>Type</td><td id="tdProp_PageType" runat="server"></td></tr>
        <tr id="trProp_PageIcon" runat="server"><td>Icon</td><td id="tdProp_PageIcon" runat="server"></td></tr>
        <tr id="trProp_FloorURL" runat="server" style="display:none"><td>Floor Plan</td><td>
            <input id="txtProp_FloorURL" runat="server" type="text" autocomplete="off" onchange="PagePropertyChange('floorurl')" />
            <div id="divProp_UploadFloor" runat="server" class="btn btn-sm btn-secondary">Upload</div></td></tr>
        <tr id="trProp_FloorScale" runat="server" style="display:none"><td>Scale</td><td id="tdFloorScaleValue" runat="server">
            <input id="rngProp_FloorScale" runat="server" type="text" min="0.1" max="3" step="0.05" oninput="PagePropertyChange('floorscale')" />
            <div id="divrangevalue" runat="server" class="rangevalue"></div></td></tr>
        <tr id="trProp_FloorPanelTheme" runat="server" style="display:none"><td>Panel Theme</td><td id="tdProp_FloorPanelTheme" runat="server"></td></tr>
        <tr id="trProp_ReportSQL" runat="server" style="display:none"><td>SQL</td><td><textarea id="txtProp_ReportSQL" runat="server" spellcheck="false" onchange="PagePropertyChange('reportsql')"></textarea></td></tr>
        <tr id="trProp_ReportStyles" runat="server" style="display:none"><td>Styles</td><td><textarea id="txtProp_ReportStyles" runat="server" spellcheck="false" onchange="PagePropertyChange('reportstyles')"></textarea></td></tr>
        <tr id="trProp_MapType" runat="server" style="display:none"><td>Map Type</td><td><select id="lstProp_MapType" runat="server" onchange="PagePropertyChange('maptype')">
            <option value="roadmap">Roadmap</option>
            <option value="satellite">Satellite</option>
            <option value="hybrid">Hybrid</option>
            <option value="terrain">Terrain</option>
        </select></td></tr>
        <tr id="trProp_MapZoom" runat="server" style="display:none"><td>Zoom</td><td><input id="txtProp_MapZoom" runat="server" type="text" onchange="PagePropertyChange('mapzoom')" /></td></tr>
        <tr id="trProp_MapLatLng" runat="server" style="display:none"><td>Center (lat, lng)</td><td><input id="txtProp_MapLatLng" runat="server" type="text" onchange="PagePropertyChange('maplatlng')" /></td></tr>
    </table>
</div>
