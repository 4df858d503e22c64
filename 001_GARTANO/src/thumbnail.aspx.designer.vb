Option Strict On
Option Explicit On

Partial Public Class thumbnail
End Class
