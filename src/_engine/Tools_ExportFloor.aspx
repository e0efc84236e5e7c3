<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_ExportFloor" %>
<div class="ExportFloorPage">
    <h4><span id="spanExportPDFHeader" runat="server">Export</span></h4>
    <div id="divPDFSettings" runat="server" class="PDFSettings">
        <label>Page size <select id="selExportPDFPageSize"><option value="letter">Letter</option><option value="legal">Legal</option><option value="a4">A4</option><option value="a3">A3</option></select></label>
        <label>Orientation <select id="selExportPDFOrientation"><option value="landscape">Landscape</option><option value="portrait">Portrait</option></select></label>
    </div>
    <div id="divExportFloors" runat="server" class="ExportFloorList"></div>
    <button id="btnExportPDF" runat="server" type="button" class="btn btn-primary" onclick="ExportFloorsToPDF()">Export to PDF</button>
    <button id="btnExportJPG" runat="server" type="button" class="btn btn-primary" onclick="ExportFloorsToJPG()">Export to JPG</button>
    <button id="btnExporttoPrint" runat="server" type="button" class="btn btn-primary" onclick="PrintFloors()">Print</button>
</div>
