Partial Public Class ReportCopy
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''LayoutRoot 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid

    '''<summary>
    '''IsExcel 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents IsExcel As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''IsPW 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents IsPW As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''IsTF 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents IsTF As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''IsFA 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents IsFA As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''IsWK 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents IsWK As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''T_NUMBER 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents T_NUMBER As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_NAME 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents T_NAME As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''OKButton 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents OKButton As Global.System.Windows.Controls.Button

    '''<summary>
    '''Cancel 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''修改字段的可访问性或将字段类型从“字段”更改为“属性”可能会损坏这些修改。
    '''</remarks>
    Friend WithEvents Cancel As Global.System.Windows.Controls.Button

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent: loads the markup, then fills the fields above by name.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Global.System.Windows.Application.LoadComponent(Me, New Global.System.Uri("/WelviTo;component/reportcopy.xaml", Global.System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), Global.System.Windows.Controls.Grid)
        Me.IsExcel = CType(Me.FindName("IsExcel"), Global.System.Windows.Controls.CheckBox)
        Me.IsPW = CType(Me.FindName("IsPW"), Global.System.Windows.Controls.CheckBox)
        Me.IsTF = CType(Me.FindName("IsTF"), Global.System.Windows.Controls.CheckBox)
        Me.IsFA = CType(Me.FindName("IsFA"), Global.System.Windows.Controls.CheckBox)
        Me.IsWK = CType(Me.FindName("IsWK"), Global.System.Windows.Controls.CheckBox)
        Me.T_NUMBER = CType(Me.FindName("T_NUMBER"), Global.C1.WPF.C1TextBoxBase)
        Me.T_NAME = CType(Me.FindName("T_NAME"), Global.C1.WPF.C1TextBoxBase)
        Me.OKButton = CType(Me.FindName("OKButton"), Global.System.Windows.Controls.Button)
        Me.Cancel = CType(Me.FindName("Cancel"), Global.System.Windows.Controls.Button)
    End Sub
End Class
