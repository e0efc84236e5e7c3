Option Strict On
Option Explicit On

Partial Public Class Test_PanZoom
End Class
