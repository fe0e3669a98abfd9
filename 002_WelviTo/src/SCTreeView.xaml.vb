Partial Public Class SCTreeView

End Class
