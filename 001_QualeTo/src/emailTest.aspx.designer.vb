Option Strict On
Option Explicit On


Partial Public Class emailTest
End Class
