<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Dialog_ProjectMenu" %>
<div id="divProjectMenu" class="ProjectMenu">
    <h4 id="MenuProjectName" runat="server" class="ProjectMenuName"></h4>
    <label for="txtProjectMenuName">Project name</label>
    <input type="text" id="txtProjectMenuName" runat="server" class="form-control" />
    <div class="ProjectMenuItems">
        <div id="divProjectMenuOpen" class="ProjectMenuItem" onclick="ProjectMenu_Open()">Open</div>
        <div id="divProjectMenuCopy" runat="server" class="ProjectMenuItem" onclick="ProjectMenu_Copy()">Copy</div>
        <div id="divProjectMenuUpgrade" class="ProjectMenuItem" onclick="ProjectMenu_Upgrade()">Upgrade</div>
        <div id="divProjectMenuLock" runat="server" class="ProjectMenuItem" onclick="ProjectMenu_Lock(true)">Lock (read-only)</div>
        <div id="divProjectMenuUnLock" runat="server" class="ProjectMenuItem" onclick="ProjectMenu_Lock(false)">Unlock</div>
        <div id="divProjectMenuDelete" class="ProjectMenuItem" onclick="ProjectMenu_Delete()">Delete</div>
    </div>
    <span id="spanProjectHostedAccount" runat="server"></span>
</div>
