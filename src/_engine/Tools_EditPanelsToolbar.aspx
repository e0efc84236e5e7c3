<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_EditPanelsToolbar" %>
<div class="EditPanelsToolbar">
    <div id="TogglePanels_employee_Container" runat="server" class="TogglePanels_Container">
        <a id="lnkAddPanel_employee" runat="server" href="javascript:void(0);" title="Add Employee">Add Employee</a>
    </div>
    <div id="TogglePanels_desk_Container" runat="server" class="TogglePanels_Container">
        <a id="lnkAddPanel_desk" runat="server" href="javascript:void(0);" title="Add Desk">Add Desk</a>
    </div>
    <div id="TogglePanels_asset_Container" runat="server" class="TogglePanels_Container">
        <a id="lnkAddPanel_asset" runat="server" href="javascript:void(0);" title="Add Asset">Add Asset</a>
    </div>
    <span id="imgDeletePanel" runat="server" class="DeletePanelButton" title="Delete">Delete</span>
</div>
