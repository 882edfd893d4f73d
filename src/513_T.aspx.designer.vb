Option Strict On
Option Explicit On


Partial Public Class _513_TC
End Class
