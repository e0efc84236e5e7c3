<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_Settings" %>
<div class="settings_page">
    <h4 class="settings_heading">Project Settings</h4>
    <button type="button" class="btn btn-success settings_save" onclick="SaveSettings()">Save</button>

    <div class="settings_section">General</div>
    <div class="settings_fieldrow"><div class="fldlabel">Custom Header</div><div class="fldvalue"><input id="txtSettings_CustomHeader" runat="server" type="text" onchange="SettingsChange('customheader')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Browser Title</div><div class="fldvalue"><input id="txtSettings_BrowserTitle" runat="server" type="text" onchange="SettingsChange('browsertitle')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Theme</div><div class="fldvalue dropdown">
        <button id="btnSettings_Theme" runat="server" type="button" class="btn dropdown-toggle" data-toggle="dropdown" onclick="LoadSettingsThemeList()">&nbsp;</button>
        <div id="divThemeMenuItems" runat="server" class="dropdown-menu"></div>
    </div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Show Side Menu</div><div class="fldvalue"><input id="chkSettings_ShowSideMenu" runat="server" type="checkbox" onclick="SettingsChange('showsidemenu')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Restricted (sign-in required)</div><div class="fldvalue"><input id="chkSettings_Restricted" runat="server" type="checkbox" onclick="SettingsChange('restricted')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Allow HTML in Fields</div><div class="fldvalue"><input id="chkSettings_AllowFieldHTML" runat="server" type="checkbox" onclick="SettingsChange('allowfieldhtml')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Auto Refresh</div><div class="fldvalue"><input id="chkSettings_AutoRefresh" runat="server" type="checkbox" onclick="SettingsChange('autorefresh')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Time Zone</div><div class="fldvalue"><div id="divTimezoneSelect" runat="server"></div></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Date Format</div><div class="fldvalue"><div id="divDateFormatSelect" runat="server"></div></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Desk Icon</div><div class="fldvalue"><div id="divDeskIconPicker" runat="server"></div></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Google Maps Key</div><div class="fldvalue"><input id="txtSettings_MapKey" runat="server" type="text" onchange="SettingsChange('mapkey')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Max Search Rows</div><div class="fldvalue"><input id="txtSettings_MaxSearchRows" runat="server" type="text" onchange="SettingsChange('maxsearchrows')" /></div></div>

    <div class="settings_section">Bookings</div>
    <div class="settings_fieldrow"><div class="fldlabel">Limit Active Bookings</div><div class="fldvalue"><input id="chkSettings_RestrictBookings" runat="server" type="checkbox" onclick="SettingsChange('restrictbookings')" /></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Booking Retention</div><div class="fldvalue"><div id="divBookingRetention" runat="server"></div></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">iCal Feeds For</div><div class="fldvalue"><div id="diviCalList" runat="server"></div></div></div>

    <div class="settings_section">Moves</div>
    <div class="settings_fieldrow"><div class="fldlabel">Supervisors Approve Moves</div><div class="fldvalue"><input id="chkSettings_TeamApprovals" runat="server" type="checkbox" onclick="SettingsChange('teamapprovals')" /></div></div>

    <div class="settings_section">Database</div>
    <div class="settings_fieldrow"><div class="fldlabel">Database</div><div class="fldvalue"><div id="divDatabaseType" runat="server">SQLite</div>
        <button id="btnConvertToSQL" runat="server" type="button" class="settings_action_btn" onclick="ShowSQLServerSettings()">Move to SQL Server</button></div></div>

    <div class="settings_section">API</div>
    <div class="settings_fieldrow"><div class="fldlabel">API Key</div><div class="fldvalue"><div id="divSettings_APIKey" runat="server"></div>
        <button id="btnSettings_CreateAPIKey" runat="server" type="button" class="settings_action_btn" onclick="CreateAPIKey()">Create API Key</button>
        <img id="imgSettings_DeleteApiKey" runat="server" src="../_engine/images/delete.png" alt="Delete API Key" title="Delete API Key" style="display:none;cursor:pointer" onclick="DeleteAPIKey()" /></div></div>

    <div id="divSSOSection" runat="server">
        <div class="settings_section">Entra ID / Single Sign-On</div>
        <div class="settings_fieldrow"><div class="fldlabel">Client ID</div><div class="fldvalue"><input id="txtSettings_AzureClientID" runat="server" type="text" onchange="SettingsChange('azureclientid')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Tenant</div><div class="fldvalue"><input id="txtSettings_AzureTenant" runat="server" type="text" onchange="SettingsChange('azuretenant')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Client Secret</div><div class="fldvalue"><input id="txtSettings_AzureClientSecret" runat="server" type="text" autocomplete="off" onchange="SettingsChange('azureclientsecret')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Cloud</div><div class="fldvalue"><select id="selSettings_AzureCloud" runat="server" onchange="SettingsChange('azurecloud')">
            <option value="">Commercial</option>
            <option value="usgov">US Government</option>
        </select></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Enable SSO</div><div class="fldvalue"><input id="chkSettings_SSOEnabled" runat="server" type="checkbox" onclick="SettingsChange('ssoenabled')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Allow Password Sign-in</div><div class="fldvalue"><input id="chkSettings_SSOFallback" runat="server" type="checkbox" onclick="SettingsChange('ssofallbackenabled')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Auto-provision Users</div><div class="fldvalue"><input id="chkSettings_SSOAutoProvision" runat="server" type="checkbox" onclick="SettingsChange('ssoautoprovision')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Email Field</div><div class="fldvalue"><input id="txtSettings_SSOEmailField" runat="server" type="text" onchange="SettingsChange('ssoemailfield')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Teams Presence</div><div class="fldvalue"><input id="chkSettings_TeamsPresence" runat="server" type="checkbox" onclick="SettingsChange('teamspresence')" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel"></div><div class="fldvalue"><button type="button" class="settings_action_btn" onclick="SaveSSOSettings()">Save SSO Settings</button></div></div>
    </div>

    <div class="settings_section">Email</div>
    <div id="divEmailSettings" runat="server"></div>

    <div class="settings_section">Side Menu</div>
    <div class="settings_fieldrow"><div class="fldlabel">Reset Side Menu</div><div class="fldvalue"><button type="button" class="settings_action_btn" onclick="ResetSideMenu()">Reset</button></div></div>
</div>
