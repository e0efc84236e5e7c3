<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Report" %>
<style id="reportStyles" runat="server"></style>
<div class="ReportPage">
    <div class="ReportHeader"><span id="spanReportHeader" runat="server" class="ReportTitle"></span><span id="spanExtraReportButtons" runat="server"></span></div>
    <div id="divReportRecords" runat="server" class="ReportRecords"></div>
    <div id="EnableReportScript" runat="server"></div>
</div>
