Option Strict On
Option Explicit On


Partial Public Class taskpane
End Class
