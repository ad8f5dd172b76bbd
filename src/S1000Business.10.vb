Partial Public Class S1000Business

End Class
