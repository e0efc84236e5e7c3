<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_SecurityGroupList" %>
<div class="SecurityGroupList">
    <h4>Security Groups <button type="button" class="btn btn-sm btn-success" onclick="LoadAjaxForm('add', 'Tools_SecurityGroupDetail.aspx', 'securitygroup', 'add','','','','','');">Add Group</button></h4>
    <div id="divSecurityGroupList" runat="server"></div>
</div>
