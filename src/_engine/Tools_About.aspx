<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_About" %>
<div id="divObbeLiaAbout" runat="server" class="about">
    <div>Application: <span id="spanAbout_AppName" runat="server"></span></div>
    <div>Version: <span id="spanAbout_Version" runat="server"></span></div>
    <div>Edition: <span id="spanAbout_Edition" runat="server"></span></div>
    <div><span id="spanAbout_Company" runat="server"></span></div>
    <div>Activation key: <input type="text" id="txtAbout_ActivationKey" runat="server" />
        <input type="button" id="btnActivate" runat="server" value="Activate" onclick="ActivateKey()" /></div>
    <span id="spanMessage" runat="server"></span>
</div>
