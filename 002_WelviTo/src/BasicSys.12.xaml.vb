Partial Public Class BasicSys
    Inherits Global.System.Windows.Controls.Page
    Implements Global.System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set once InitializeComponent has run; a second call returns early so the markup is never
    ''' loaded onto this page twice.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/WelviTo;component/basicsys.xaml", Global.System.UriKind.Relative)

        #ExternalSource("..\..\BasicSys.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)

        #End ExternalSource
    End Sub
End Class
