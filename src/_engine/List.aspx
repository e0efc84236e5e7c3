<%@ Page AutoEventWireup="false" Inherits="ObbeLia.List" %>
<div class="ListHeaderBar">
    <div id="divListHeader" runat="server" class="ListHeader"></div>
    <span id="imgListAddButton" runat="server" class="sm-add-btn" title="Add">+</span>
    <span id="imgListDeleteButton" runat="server" class="sm-delete-btn" title="Delete">&minus;</span>
    <span id="imgListSearchButton" runat="server" class="sm-icon-circle" title="Search">&#128269;</span>
</div>
<div id="divListBody" runat="server" class="ListBody"></div>
