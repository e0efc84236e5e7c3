<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_RecycleBin" %>
<div class="RecycleBinPage">
    <h4>Recycle Bin
        <span id="spanRestoreAll" runat="server"><button type="button" class="btn btn-sm btn-outline-success" onclick="RestoreAllRecycleBin()">Restore All</button></span>
        <span id="spanEmptyBin" runat="server"><button type="button" class="btn btn-sm btn-outline-danger" onclick="EmptyRecycleBin()">Empty Recycle Bin</button></span>
    </h4>
    <div class="rb-note">Deleted items are kept for 30 days.</div>
    <div id="divRecycleBinEmpty" runat="server" style="display:none">The Recycle Bin is empty.</div>
    <div id="divRecycleBinTable" runat="server">
        <table class="rb-table">
            <thead><tr><th>Type</th><th>Name</th><th>Deleted By</th><th>Deleted</th><th></th></tr></thead>
            <tbody id="tbodyRecycleBin" runat="server"></tbody>
        </table>
    </div>
</div>
