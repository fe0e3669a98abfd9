' Shows and edits the page setup of the active worksheet of a SpreadsheetGear workbook inside a C1
' window. The caller must set EW and W before the control loads, because every handler uses them.
' On load, the sheet's page settings are copied into the controls while the workbook-set lock is
' held. OK writes the controls back under the same lock and closes the window, and Cancel closes
' it without writing. The preset-margins button only changes the margin controls, so its values
' reach the sheet only through OK.
Imports System.Windows.Controls
Imports System.Windows
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear
Partial Public Class ChildPage : Inherits UserControl

#Region " Construction "

    ''' <summary>
    ''' Window that hosts this page; both Cancel and OK close it, so it must be assigned before
    ''' either button is clicked.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Workbook whose active worksheet is read on load and written on OK; each access is bracketed
    ''' by GetLock and ReleaseLock on its WorkbookSet.
    ''' </summary>
    Public EW As IWorkbook

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    Private Sub PageSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The lock is held for the whole read so the sheet cannot change part-way through, and it
        ' must be paired with the ReleaseLock at the end.
        EW.WorkbookSet.GetLock()
        '页面
        If EW.ActiveWorksheet.PageSetup.Orientation = PageOrientation.Portrait Then
            R_V.IsChecked = True
        Else
            R_H.IsChecked = True
        End If
        T_PrintArea.Text = EW.ActiveWorksheet.PageSetup.PrintArea
        '页边距
        C1Up.Value = EW.ActiveWorksheet.PageSetup.TopMargin
        C1Bottom.Value = EW.ActiveWorksheet.PageSetup.BottomMargin
        C1Left.Value = EW.ActiveWorksheet.PageSetup.LeftMargin
        C1Right.Value = EW.ActiveWorksheet.PageSetup.RightMargin
        C1Header.Value = EW.ActiveWorksheet.PageSetup.HeaderMargin
        C1Footer.Value = EW.ActiveWorksheet.PageSetup.FooterMargin
        IsBlackAndWhite.IsChecked = EW.ActiveWorksheet.PageSetup.BlackAndWhite
        T_TitleRows.Text = EW.ActiveWorksheet.PageSetup.PrintTitleRows
        T_TitleColumns.Text = EW.ActiveWorksheet.PageSetup.PrintTitleColumns
        IsPrintGridlines.IsChecked = EW.ActiveWorksheet.PageSetup.PrintGridlines
        IsPrintHeadings.IsChecked = EW.ActiveWorksheet.PageSetup.PrintHeadings
        If EW.ActiveWorksheet.PageSetup.CenterHorizontally Then
            C_H.IsChecked = True
        Else
            C_H.IsChecked = False
        End If
        If EW.ActiveWorksheet.PageSetup.CenterVertically Then
            C_V.IsChecked = True
        Else
            C_V.IsChecked = False
        End If
        ' Only four paper sizes map to list entries 0 to 3; any other size leaves the selection as
        ' it was and puts the text "其他" in the box.
        If EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperA4 Then
            C_PS.SelectedIndex = 0
        ElseIf EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperA3 Then
            C_PS.SelectedIndex = 1
        ElseIf EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperB4 Then
            C_PS.SelectedIndex = 2
        ElseIf EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperB5 Then
            C_PS.SelectedIndex = 3
        Else
            C_PS.Text = "其他"
        End If
        ' Fit-to-pages and zoom exclusively share one pair of radio buttons, so only the active
        ' mode's numbers are loaded and the other mode's spinners keep their defaults.
        If EW.ActiveWorksheet.PageSetup.FitToPages = True Then
            IsZ2.IsChecked = True
            T_FTPW.Value = EW.ActiveWorksheet.PageSetup.FitToPagesWide
            T_FTPT.Value = EW.ActiveWorksheet.PageSetup.FitToPagesTall
        Else
            IsZ1.IsChecked = True
            T_Zoom.Value = EW.ActiveWorksheet.PageSetup.Zoom
        End If
        EW.WorkbookSet.ReleaseLock()
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        EW.WorkbookSet.GetLock()
        ' If any write throws, the message is shown and the lock is still released and the window
        ' still closed. Settings written before the failing one stay applied.
        Try
            If R_V.IsChecked = True Then
                EW.ActiveWorksheet.PageSetup.Orientation = PageOrientation.Portrait
            Else
                EW.ActiveWorksheet.PageSetup.Orientation = PageOrientation.Landscape
            End If
            ' An empty box is skipped and the sheet keeps its existing print area, whereas title
            ' rows and columns are written even when empty.
            If T_PrintArea.Text <> "" Then
                EW.ActiveWorksheet.PageSetup.PrintArea = T_PrintArea.Text
            End If
            EW.ActiveWorksheet.PageSetup.TopMargin = C1Up.Value
            EW.ActiveWorksheet.PageSetup.BottomMargin = C1Bottom.Value
            EW.ActiveWorksheet.PageSetup.LeftMargin = C1Left.Value
            EW.ActiveWorksheet.PageSetup.RightMargin = C1Right.Value
            EW.ActiveWorksheet.PageSetup.HeaderMargin = C1Header.Value
            EW.ActiveWorksheet.PageSetup.FooterMargin = C1Footer.Value
            EW.ActiveWorksheet.PageSetup.CenterHorizontally = C_H.IsChecked.Value
            EW.ActiveWorksheet.PageSetup.CenterVertically = C_V.IsChecked.Value
            EW.ActiveWorksheet.PageSetup.BlackAndWhite = IsBlackAndWhite.IsChecked.Value
            EW.ActiveWorksheet.PageSetup.PrintTitleRows = T_TitleRows.Text
            EW.ActiveWorksheet.PageSetup.PrintTitleColumns = T_TitleColumns.Text
            EW.ActiveWorksheet.PageSetup.PrintGridlines = IsPrintGridlines.IsChecked.Value
            EW.ActiveWorksheet.PageSetup.PrintHeadings = IsPrintHeadings.IsChecked.Value
            ' An index outside 0 to 3, such as -1 when "其他" was shown, leaves the sheet's paper
            ' size unchanged.
            If C_PS.SelectedIndex = 0 Then
                EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperA4
            ElseIf C_PS.SelectedIndex = 1 Then
                EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperA3
            ElseIf C_PS.SelectedIndex = 2 Then
                EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperB4
            ElseIf C_PS.SelectedIndex = 3 Then
                EW.ActiveWorksheet.PageSetup.PaperSize = PaperSize.PaperB5
            End If
            ' CInt rounds half to even, so a spinner value of 2.5 becomes 2 and 3.5 becomes 4.
            If IsZ1.IsChecked = True Then
                EW.ActiveWorksheet.PageSetup.FitToPages = False
                EW.ActiveWorksheet.PageSetup.Zoom = CInt(T_Zoom.Value)
            Else
                EW.ActiveWorksheet.PageSetup.FitToPages = True
                EW.ActiveWorksheet.PageSetup.FitToPagesWide = CInt(T_FTPW.Value)
                EW.ActiveWorksheet.PageSetup.FitToPagesTall = CInt(T_FTPT.Value)
            End If
            ' When C_R is checked, each workbook style whose font name exactly matches one of the
            ' eight listed names gets the paired name, and other names stay as they are. The loop
            ' counts from 1 and indexes with F_Type - 1 because Styles is zero-based, and a
            ' workbook with no styles skips it.
            If C_R.IsChecked = True Then
                For F_Type As Integer = 1 To EW.Styles.Count
                    If EW.Styles(F_Type - 1).Font.Name = "宋体" Then
                        EW.Styles(F_Type - 1).Font.Name = "SimSun"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "新宋体" Then
                        EW.Styles(F_Type - 1).Font.Name = "NSimSun"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "黑体" Then
                        EW.Styles(F_Type - 1).Font.Name = "SimHei"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "楷体" Then
                        EW.Styles(F_Type - 1).Font.Name = "KaiTi"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "仿宋" Then
                        EW.Styles(F_Type - 1).Font.Name = "FangSong"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "细明体" Then
                        EW.Styles(F_Type - 1).Font.Name = "MingLiu"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "微软雅黑" Then
                        EW.Styles(F_Type - 1).Font.Name = "Microsoft YaHei"
                    ElseIf EW.Styles(F_Type - 1).Font.Name = "微软正黑体" Then
                        EW.Styles(F_Type - 1).Font.Name = "Microsoft JhengHei"
                    End If
                Next
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
        EW.WorkbookSet.ReleaseLock()
        W.Close()
    End Sub

    ''' <summary>
    ''' Fills the six margin spinners with fixed preset values; nothing reaches the sheet until OK,
    ''' and Cancel discards them.
    ''' </summary>
    Private Sub B_BZ_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_BZ.Click
        C1Up.Value = 70.8661
        C1Bottom.Value = 70.8661
        C1Left.Value = 53.8582
        C1Right.Value = 53.8582
        C1Header.Value = 36.8503
        C1Footer.Value = 36.8503
    End Sub
#End Region

End Class
