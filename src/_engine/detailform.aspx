<%@ Page AutoEventWireup="false" Inherits="ObbeLia.DetailForm" %>
<div id="divDetailFormBody" runat="server" class="DetailFormBody">
    <div id="divDetailFormButtons" runat="server" class="DetailFormButtons"></div>
    <div id="divDetailFormFields" runat="server"></div>
</div>
<div id="DetailFormScripts" runat="server"></div>
