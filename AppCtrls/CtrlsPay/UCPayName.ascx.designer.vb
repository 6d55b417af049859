Partial Public Class UCPayName
End Class
