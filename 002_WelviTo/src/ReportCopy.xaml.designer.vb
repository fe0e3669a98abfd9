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
End Class
