<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Test_PanZoom3" %>
<!DOCTYPE html>
<html>
<head>
    <title>Test PanZoom3</title>
</head>
<body>
    <div id="divPanZoom" style="width:100%;height:100vh;overflow:hidden"></div>
</body>
</html>
