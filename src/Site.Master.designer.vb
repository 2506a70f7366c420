Option Strict On
Option Explicit On


Partial Public Class Site
End Class
