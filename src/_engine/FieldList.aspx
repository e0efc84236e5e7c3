<%@ Page AutoEventWireup="false" Inherits="ObbeLia.FieldList" %>
<div class="FieldListPage">
    <div class="FieldListToolbar">
        <button type="button" class="btn btn-success" onclick="SaveFieldProps()">Save</button>
        <button type="button" class="btn btn-secondary" onclick="AddField()">Add Field</button>
        <label>Category <select id="lstFieldsCategory" runat="server" onchange="FieldsCategoryChanged(this)"></select></label>
    </div>
    <div id="divFieldList" runat="server" class="FieldList"></div>
</div>
