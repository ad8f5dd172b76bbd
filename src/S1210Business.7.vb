Partial Public Class S1210Business

End Class
