<%@ Page AutoEventWireup="false" Inherits="ObbeLia.TestAzureAuth" %>
<!DOCTYPE html>
<html>
<head>
    <title>Test Azure Auth</title>
</head>
<body>
    <form id="form1" runat="server">
        <div></div>
    </form>
</body>
</html>
