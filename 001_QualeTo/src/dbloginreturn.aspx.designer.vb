Partial Public Class dbloginreturn
End Class
