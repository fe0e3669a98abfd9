' A WPF dialog, hosted in a C1Window, that edits one SpreadsheetGear shape. W, SP and EW must be
' assigned before the control loads, because the Loaded handler reads SP and EW right away.
' Loading copies the shape's properties into the controls and turns controls on or off by shape
' kind. OK writes the values back and closes W, Cancel only closes, and AllButton unhides every
' shape on the active sheet. Each access to the shape happens while the workbook set lock is held.
Imports System.Windows
Imports System.Windows.Controls
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear
Imports C1.WPF

Partial Public Class ChildShape
    Inherits UserControl

    Public W As C1.WPF.C1Window
    Public SP As IShape
    Public EW As IWorkbook
    Dim Type As Integer

    Public Sub New()
        ' 此调用是 Windows 所需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Fills the form from SP. Try/Finally releases the workbook set lock even if reading a
    ''' property throws.
    ''' </summary>
    Private Sub ChildShape_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EW.WorkbookSet.GetLock()
        Try
        ' Buttons and list boxes get no fill colour or line setting, so those editors are turned
        ' off.
        If SP.FormControlType = FormControlType.Button Then
            T_ForeColor.IsEnabled = False
            IsLine.IsEnabled = False
        End If
        If SP.FormControlType = FormControlType.ListBox Then
            T_ForeColor.IsEnabled = False
            IsLine.IsEnabled = False
        End If
        If SP.FormControlType = FormControlType.CheckBox Then
            T_Link.IsEnabled = True
            T_Link.Text = SP.ControlFormat.LinkedCell
            ' Alpha is fixed at 255, so any transparency in the shape's colour is not shown or
            ' kept.
            T_ForeColor.SelectedColor = System.Windows.Media.Color.FromArgb(255, CByte((SP.Fill.ForeColor.RGB.R)), CByte(SP.Fill.ForeColor.RGB.G), CByte(SP.Fill.ForeColor.RGB.B))
        End If
        If SP.Type = ShapeType.TextBox Then
            IsRead.IsEnabled = True
            IsRead.IsChecked = CBool(SP.TextFrame.LockText)
        End If
        If SP.Type = ShapeType.TextBox Or SP.Type = ShapeType.AutoShape Then
            T_ForeColor.SelectedColor = System.Windows.Media.Color.FromArgb(255, CByte((SP.Fill.ForeColor.RGB.R)), CByte(SP.Fill.ForeColor.RGB.G), CByte(SP.Fill.ForeColor.RGB.B))
        End If
        ' Maps placement to the radio buttons: MoveAndSize checks R_3, Move checks R_2, and any
        ' other value checks R_1.
        If SP.Placement = Placement.MoveAndSize Then
            R_3.IsChecked = True
        Else
            If SP.Placement = Placement.Move Then
                R_2.IsChecked = True
            Else
                R_1.IsChecked = True
            End If
        End If
        ' Selects the first font item whose Tag equals the shape's font name. If none matches,
        ' nothing is selected, and OK then leaves the font unchanged.
        For Each cbi As C1.WPF.C1ComboBoxItem In Me.C_Font.Items
            If cbi.Tag = SP.TextFrame.Characters.Font.Name Then
                cbi.IsSelected = True
                Exit For
            End If
        Next

        ' The checkbox shows hidden, not visible, so the value is inverted here and again on save.
        IsShapeVisible.IsChecked = Not SP.Visible
        IsLine.IsChecked = CBool(SP.Line.Visible)
        Me.T_Title.Text = SP.TextFrame.Characters.Text
        Me.T_FontSize.Value = CDbl(SP.TextFrame.Characters.Font.Size)
        Me.IsBold.IsChecked = CBool(SP.TextFrame.Characters.Font.Bold)
        Me.T_Heiget.Value = CDbl(SP.Height)
        Me.T_Width.Value = CDbl(SP.Width)
        Me.T_Left.Value = CDbl(SP.Left)
        Me.T_Top.Value = CDbl(SP.Top)
        Me.T_Name.Text = SP.Name
        IsLock.IsChecked = CBool(SP.Locked)
        IsPrint.IsChecked = CBool(SP.PrintObject)
        Finally
            EW.WorkbookSet.ReleaseLock()
        End Try
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' An empty name is rejected before the lock is taken, so nothing on the shape changes.
        If Me.T_Name.Text = "" Then
            C1MessageBox.Show("名称不能为空！", KBModule.MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return
        End If
        EW.WorkbookSet.GetLock()
        SP.TextFrame.Characters.Text = Me.T_Title.Text
        If C_Font.SelectedItem IsNot Nothing Then
            SP.TextFrame.Characters.Font.Name = C_Font.SelectedItem.Tag
        End If
        SP.TextFrame.Characters.Font.Size = Me.T_FontSize.Value
        SP.TextFrame.Characters.Font.Bold = CBool(Me.IsBold.IsChecked)
        SP.Name = Me.T_Name.Text
        SP.Locked = CBool(IsLock.IsChecked)
        SP.PrintObject = CBool(IsPrint.IsChecked)
        If SP.FormControlType = FormControlType.CheckBox Then
            SP.ControlFormat.LinkedCell = Me.T_Link.Text
            ' A checkbox whose caption is empty gets a single space instead.
            If SP.TextFrame.Characters.Text = "" Then
                SP.TextFrame.Characters.Text = " "
            End If
        End If
        If SP.Type = ShapeType.TextBox Then
            SP.TextFrame.LockText = CBool(IsRead.IsChecked)
        End If

        ' Reverses the load mapping: R_1 gives FreeFloating, R_2 gives Move, and anything else
        ' gives MoveAndSize.
        If R_1.IsChecked = True Then
            SP.Placement = Placement.FreeFloating
        Else
            If R_2.IsChecked = True Then
                SP.Placement = Placement.Move
            Else
                SP.Placement = Placement.MoveAndSize
            End If
        End If
        SP.Height = Me.T_Heiget.Value
        SP.Width = Me.T_Width.Value
        SP.Left = Me.T_Left.Value
        SP.Top = Me.T_Top.Value

        ' Only the shape kinds whose colour was loaded get a colour written. Solid() then makes
        ' the fill a plain colour.
        If SP.FormControlType = FormControlType.CheckBox OrElse SP.Type = ShapeType.TextBox OrElse SP.Type = ShapeType.AutoShape Then
            SP.Fill.ForeColor.RGB = SpreadsheetGear.Color.FromArgb(255, Me.T_ForeColor.SelectedColor.R, Me.T_ForeColor.SelectedColor.G, Me.T_ForeColor.SelectedColor.B)
            SP.Fill.Solid()
        End If
        SP.Line.Visible = CBool(Me.IsLine.IsChecked)
        SP.Visible = Not Me.IsShapeVisible.IsChecked
        EW.WorkbookSet.ReleaseLock()
        W.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    Private Sub AllButton_Click(sender As Object, e As RoutedEventArgs) Handles AllButton.Click
        EW.WorkbookSet.GetLock()
        ' Unhides every shape on the active worksheet. Edits made in this dialog are not applied
        ' before W closes.
        For Each SP As IShape In EW.ActiveWorksheet.Shapes
            SP.Visible = True
        Next
        EW.WorkbookSet.ReleaseLock()
        W.Close()

    End Sub

End Class
