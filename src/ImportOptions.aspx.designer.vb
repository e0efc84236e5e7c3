Option Strict On
Option Explicit On


Partial Public Class ImportOptions

End Class
