<%@ Page AutoEventWireup="false" Inherits="ObbeLia.default_project" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>ObbeLia</title>
    <asp:Literal ID="litCSRFToken" runat="server" />
    <asp:Literal ID="litAppCSS" runat="server" />
    <asp:Literal ID="litAppScripts" runat="server" />
</head>
<body id="body" runat="server">
    <form id="form1" runat="server">
        <div id="divFloorWindows" runat="server"></div>
        <span id="spanKeyPrompt" runat="server"></span>
    </form>
    <span id="spanProjectSetupScripts" runat="server"></span>
</body>
</html>
