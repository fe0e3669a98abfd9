Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

End Class
