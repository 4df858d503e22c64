Option Strict On
Option Explicit On


Partial Public Class searchpane
End Class
