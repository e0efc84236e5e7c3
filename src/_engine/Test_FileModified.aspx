<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Test_FileModified" %>
<!DOCTYPE html>
<html>
<head>
    <title>Test File Modified</title>
</head>
<body>
    <form id="form1" runat="server">
        <div></div>
    </form>
</body>
</html>
