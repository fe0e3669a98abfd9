Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

End Class
