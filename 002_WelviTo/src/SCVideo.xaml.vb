Partial Public Class SCVideo

End Class
