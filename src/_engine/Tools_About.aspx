<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_About" %>
<div id="divObbeLiaAbout" runat="server" class="AboutPage">
    <h4><span id="spanAbout_AppName" runat="server"></span></h4>
    <table class="AboutTable">
        <tr><td>Version</td><td><span id="spanAbout_Version" runat="server"></span></td></tr>
        <tr><td>Edition</td><td><span id="spanAbout_Edition" runat="server"></span></td></tr>
        <tr><td>Company</td><td><span id="spanAbout_Company" runat="server"></span></td></tr>
        <tr><td>Activation Key</td><td><input id="txtAbout_ActivationKey" runat="server" type="text" autocomplete="off" />
            <input id="btnActivate" runat="server" type="button" value="Activate" onclick="ActivateKey()" /></td></tr>
    </table>
    <span id="spanMessage" runat="server"></span>
</div>
