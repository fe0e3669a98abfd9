Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class ChildProgress
    Inherits UserControl

    ''' <summary>
    ''' Set by the caller; this class never assigns or checks either field.
    ''' </summary>
    Public W As C1Window
    Public RRID As String
End Class
