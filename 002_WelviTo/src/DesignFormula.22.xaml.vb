Imports System.Data.SQLite
Imports Newtonsoft

Partial Public Class DesignFormula
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set on the first InitializeComponent call, after which later calls return early, so the XAML
    ''' at the component URI is never loaded twice into this control.
    ''' </summary>
    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/WelviTo;component/design/designformula.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\Design\DesignFormula.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
End Class
