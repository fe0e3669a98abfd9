<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ChildHomeSet
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    Implements System.Windows.Markup.IStyleConnector

    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid

    Friend WithEvents G_Demo As Global.System.Windows.Controls.Grid

    Friend WithEvents GridCJ As Global.C1.WPF.DataGrid.C1DataGrid

    Friend WithEvents C_PLUGINTYPE As Global.C1.WPF.C1ComboBox

    Friend WithEvents C_Orientation As Global.C1.WPF.C1ComboBox

    Friend WithEvents T_State As Global.System.Windows.Controls.TextBlock

    Friend WithEvents B_Sel As Global.System.Windows.Controls.Button

    Friend WithEvents GridGDL As Global.C1.WPF.DataGrid.C1DataGrid

    Friend WithEvents GridGDH As Global.C1.WPF.DataGrid.C1DataGrid

    Friend WithEvents B_Ok As Global.System.Windows.Controls.Button

    Friend WithEvents B_Close As Global.System.Windows.Controls.Button

    Friend WithEvents B_Preview As Global.System.Windows.Controls.Button

    Friend WithEvents B_Add As Global.System.Windows.Controls.Button

    Friend WithEvents B_Del As Global.System.Windows.Controls.Button

    Friend WithEvents S_ImageGroup As Global.System.Windows.Controls.ScrollViewer

    Friend WithEvents L_Image As Global.System.Windows.Controls.ListBox

    Friend WithEvents B_IGOK As Global.System.Windows.Controls.Button

    Friend WithEvents B_IGGB As Global.System.Windows.Controls.Button

    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/WelviTo;component/home/childhomeset.xaml", Global.System.UriKind.Relative)

        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.LayoutRoot = CType(target, Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.G_Demo = CType(target, Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.GridCJ = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Return
        End If
        If (connectionId = 5) Then
            Me.C_PLUGINTYPE = CType(target, Global.C1.WPF.C1ComboBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.C_Orientation = CType(target, Global.C1.WPF.C1ComboBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.T_State = CType(target, Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 8) Then
            Me.B_Sel = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 9) Then
            Me.GridGDL = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Return
        End If
        If (connectionId = 10) Then
            Me.GridGDH = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Return
        End If
        If (connectionId = 11) Then
            Me.B_Ok = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 12) Then
            Me.B_Close = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 13) Then
            Me.B_Preview = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 14) Then
            Me.B_Add = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 15) Then
            Me.B_Del = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 16) Then
            Me.S_ImageGroup = CType(target, Global.System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 17) Then
            Me.L_Image = CType(target, Global.System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.B_IGOK = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 19) Then
            Me.B_IGGB = CType(target, Global.System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = True
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 4) Then
            CType(target, Global.System.Windows.Controls.Button).AddHandler(Global.System.Windows.Controls.Button.ClickEvent, New Global.System.Windows.RoutedEventHandler(AddressOf Me.GX))
            Return
        End If
    End Sub

End Class
