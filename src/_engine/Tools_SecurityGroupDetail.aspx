<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_SecurityGroupDetail" %>
<div class="SecurityGroupDetail">
    <h4><span id="spanSecurityGroupHeading" runat="server">Security Group</span>
        <button id="btnSecGroupSave" runat="server" type="button" class="btn btn-success" onclick="SaveSecurityGroup()">Save</button>
        <button id="divDeleteSecurityGroup" runat="server" type="button" class="btn btn-outline-danger">Delete</button>
    </h4>
    <input id="txtSecurityGroupid" runat="server" type="hidden" />
    <div class="settings_fieldrow"><div class="fldlabel">Group Name</div><div class="fldvalue"><input id="txtSecurityGroupName" runat="server" type="text" autocomplete="off" /></div></div>
    <div id="divAdminGroupNote" runat="server" style="display:none">The Admin group always has every permission and sees every page.</div>
    <div class="secgroup-section">Permissions</div>
    <div id="divPermissionsList" runat="server"></div>
    <div id="divBookingRules" runat="server">
        <div class="secgroup-section">Booking Rules</div>
        <div class="settings_fieldrow"><div class="fldlabel">Allowed Days</div><div class="fldvalue">
            <label><input type="checkbox" bookingrule="day" value="Su" /> Su</label>
            <label><input type="checkbox" bookingrule="day" value="Mo" /> Mo</label>
            <label><input type="checkbox" bookingrule="day" value="Tu" /> Tu</label>
            <label><input type="checkbox" bookingrule="day" value="We" /> We</label>
            <label><input type="checkbox" bookingrule="day" value="Th" /> Th</label>
            <label><input type="checkbox" bookingrule="day" value="Fr" /> Fr</label>
            <label><input type="checkbox" bookingrule="day" value="Sa" /> Sa</label>
        </div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Max Days in Advance</div><div class="fldvalue"><input id="txtBookingMaxAdvanceDays" runat="server" type="text" inputmode="numeric" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Max Active Bookings</div><div class="fldvalue"><input id="txtBookingMaxActive" runat="server" type="text" inputmode="numeric" /></div></div>
    </div>
    <div id="divSyncProtection" runat="server">
        <div class="settings_fieldrow"><div class="fldlabel">Protect from Sync</div><div class="fldvalue"><input id="chkProtectFromSync" runat="server" type="checkbox" /></div></div>
    </div>
    <div id="lblHidePagesHeading" runat="server" class="secgroup-section" style="display:none">Hidden Pages</div>
    <div id="divGroupTree"></div>
    <div id="contentsJSON" runat="server"></div>
</div>
