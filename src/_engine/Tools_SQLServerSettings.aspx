<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_SQLServerSettings" %>
<div class="SQLServerSettings">
    <h4>SQL Server Settings</h4>
    <div class="settings_fieldrow"><div class="fldlabel">Server</div><div class="fldvalue"><input id="txtSQLServer" runat="server" type="text" list="sqlservers" autocomplete="off" />
        <datalist id="sqlservers" runat="server"></datalist></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Windows Authentication</div><div class="fldvalue"><input id="chkWindowsAuthentication" runat="server" type="checkbox" checked="checked" onclick="ToggleSQLCredentials(this)" /></div></div>
    <div id="divSQLCredentials" runat="server" style="display:none">
        <div class="settings_fieldrow"><div class="fldlabel">Username</div><div class="fldvalue"><input id="txtSQLUsername" runat="server" type="text" autocomplete="off" /></div></div>
        <div class="settings_fieldrow"><div class="fldlabel">Password</div><div class="fldvalue"><input id="txtSQLPassword" runat="server" type="password" autocomplete="off" /></div></div>
    </div>
    <div id="divSQLServerTestResult"></div>
    <button type="button" class="btn btn-secondary" onclick="TestSQLServerConnection()">Test Connection</button>
    <button id="btnSaveSQLServerSettings" runat="server" type="button" class="btn btn-success" onclick="SaveSQLServerSettings(this)">Move to SQL Server</button>
</div>
