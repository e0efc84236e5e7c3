<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Layer" %>
<div class="modal-header">
    <h4 class="modal-title">Layer</h4>
    <button type="button" class="close" onclick="$('#divPopupDialog').modal('hide');">&times;</button>
</div>
<div id="divLayerForm" class="modal-body">
    <div class="fieldrow"><div class="fldLabel">Name</div><input type="text" id="txtLayerName" runat="server" maxlength="50" /></div>
    <div class="fieldrow"><div class="fldLabel">Type</div>
        <span id="lblLayerType" runat="server"></span>
        <select id="lstLayerType" runat="server">
            <option value="employee">Employee</option>
            <option value="desk">Desk</option>
            <option value="asset">Asset</option>
            <option value="booking">Booking</option>
            <option value="annotation">Annotation</option>
        </select>
    </div>
    <div id="divLayerSQL" runat="server" class="fieldrow"><div class="fldLabel">SQL</div><textarea id="txtLayerSQL" runat="server" rows="6" cols="50"></textarea></div>
    <div class="fieldrow"><div class="fldLabel">Order</div><input type="text" id="txtLayerOrder" runat="server" /></div>
    <div class="fieldrow"><input type="checkbox" id="chkApplied" runat="server" /> <label for="chkApplied">Applied</label></div>
    <div id="divLayerOpacity" runat="server" class="fieldrow"><div class="fldLabel">Opacity</div>
        <input type="text" id="rngOpacity" runat="server" min="0" max="100" value="100" oninput="document.getElementById('lblOpacityValue').innerHTML = this.value + '%'" />
        <span id="lblOpacityValue" runat="server">100%</span>
    </div>
    <div id="divLayerScope" runat="server" class="fieldrow" style="display:none"><div class="fldLabel">Scope</div>
        <input type="radio" id="radScopeGlobal" runat="server" name="layerscope" value="global" /> <label for="radScopeGlobal">All floors</label>
        <input type="radio" id="radScopeFloor" runat="server" name="layerscope" value="floor" /> <label for="radScopeFloor">This floor</label>
    </div>
</div>
<div class="modal-footer">
    <button type="button" id="btnDeleteLayer" runat="server" class="btn btn-danger">Delete</button>
    <button type="button" class="btn btn-primary">Save</button>
</div>
