Partial Public Class dblogin
End Class
