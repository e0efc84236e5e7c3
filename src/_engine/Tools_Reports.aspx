<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_Reports" %>
<div class="SystemReportsPage">
    <h4 id="ReportsHeading" runat="server">Reports</h4>
    <div id="divSystemReportList" runat="server"></div>
</div>
