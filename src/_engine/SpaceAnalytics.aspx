<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_SpaceAnalytics" %>
<div class="sa-page">
    <div id="divToolbar" runat="server" class="sa-toolbar"></div>
    <div id="divKPIStrip" runat="server" class="sa-kpis"></div>
    <div id="divFloorTable" runat="server" class="sa-floors"></div>
    <asp:Literal ID="litAnalyticsData" runat="server" />
</div>
