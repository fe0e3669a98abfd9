''' <summary>
''' The tree in DesignOLAP's left column. DesignOLAP sets only its font size, size and border.
''' </summary>
Partial Public Class DataIntegpath
    Inherits System.Windows.Controls.TreeView
End Class
