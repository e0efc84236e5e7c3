<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools" %>
<div id="divContentsButtons" runat="server" class="ContentsButtons"></div>
<div id="EditMenuButtons" runat="server" class="EditMenuButtons">
    <button type="button" class="btn btn-success btn-sm" onclick="SaveContents()">Save</button>
    <button type="button" class="btn btn-secondary btn-sm" onclick="CancelEditContents()">Cancel</button>
</div>
<button id="btnEditContents" runat="server" type="button" class="btn btn-sm btnEditContents" onclick="EditContents()">Edit Menu</button>
<div id="menutree" runat="server" class="menutree"></div>
<div id="contentsJSON" runat="server"></div>
