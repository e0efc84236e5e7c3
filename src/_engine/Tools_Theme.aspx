<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Tools_Theme" %>
<div class="ThemeEditor">
    <h4>Theme
        <button type="button" class="btn btn-success" onclick="SaveTheme()">Save</button>
        <span id="imgDeleteTheme" runat="server" class="btn btn-outline-danger" onclick="DeleteTheme()">Delete</span>
    </h4>
    <div class="settings_fieldrow"><div class="fldlabel">Theme Name</div><div class="fldvalue"><input id="txtThemeName" runat="server" type="text" autocomplete="off" /></div></div>
    <div class="ThemeFields">
        <div class="ThemeFieldsColumn"><div class="ThemeFieldsHeading">Employee Panel</div><div id="divThemeFields_employeepanel" runat="server"></div></div>
        <div class="ThemeFieldsColumn"><div class="ThemeFieldsHeading">Asset Panel</div><div id="divThemeFields_assetpanel" runat="server"></div></div>
        <div class="ThemeFieldsColumn"><div class="ThemeFieldsHeading">Desk Panel</div><div id="divThemeFields_deskpanel" runat="server"></div></div>
    </div>
    <div class="ThemeFieldsHeading">CSS</div>
    <textarea id="txtThemeCSS" runat="server" class="ThemeCSS" spellcheck="false"></textarea>
</div>
