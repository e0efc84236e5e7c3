<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Add" %>
<div class="modal-header">
    <h4 class="modal-title">Add</h4>
    <button type="button" class="close" onclick="$('#divPopupDialog').modal('hide');">&times;</button>
</div>
<div id="divAddForm" class="modal-body">
    <div class="fieldrow"><div class="fldLabel">Name</div><input type="text" id="txtAddName" maxlength="50" /></div>
    <div id="divAddReport" class="fieldrow"><div class="fldLabel">Table</div><select id="lstAddReportTableList" runat="server"></select></div>
    <div id="divAddList" class="fieldrow"><div class="fldLabel">List of</div>
        <select id="lstAddListTypeList" runat="server">
            <option value="list">Employees</option>
            <option value="list_assets">Assets</option>
            <option value="list_desks">Desks</option>
            <option value="list_moves">Moves</option>
            <option value="list_bookings">Bookings</option>
            <option value="list_requests">Service Requests</option>
        </select>
    </div>
    <div id="divAddBranch" class="fieldrow"><div class="fldLabel">Floor</div><select id="lstBranchFloor" runat="server"></select></div>
</div>
