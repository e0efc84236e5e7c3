<%@ Page AutoEventWireup="false" Inherits="ObbeLia.SubscriptionCreated" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Obbelia.NET - Subscription</title>
    <link href="__Obbelia.css" rel="stylesheet" />
</head>
<body>
    <form id="form1" runat="server">
        <div style="padding:20px;font-size:18px;font-family:'Segoe UI Light', 'Segoe UI', Arial;">
            <span id="spanMsg" runat="server"></span>
            <br /><br /><a href="default.aspx">Back to the project list</a>
        </div>
    </form>
</body>
</html>
