' Loads one SYS_TEMPLATE_CHART row into the chart-template editor, lets the user adjust the live
' chart CI, and writes every setting back to the same row. ChartView_Loaded reads RID and MGID
' from the page URI, and those two fields drive the rest of the page: RID keys the SELECT and the
' UPDATE, and MGID is the GID passed back to Report.xaml. The check-box handlers change CI
' straight away for preview, while B_Save_Click and B_Close_Click go through SaveTemp for
' persistence. The load and save column lists mirror each other, including the inverted ISSINGLE
' flag and the "x,y" LABELOFFSET text, so a change to one must be matched in the other.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Data.Wpf.Sqlite

Partial Public Class ChartView

    ''' <summary>
    ''' RID keys the SYS_TEMPLATE_CHART row that is both read and written. Both come from the page's
    ''' URI; MGID goes back to the Report page as its GID.
    ''' </summary>
    Dim RID, MGID As String

    Private Sub ChartView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the page is re-entered, so the handler detaches itself and
        ' the row is read only once.
        RemoveHandler Me.Loaded, AddressOf ChartView_Loaded
        ' Report's EditTemp comes here with /Design/ChartView.xaml?RID=...&GID=... .
        Dim Q As String = NavigationService.Source.OriginalString
        ' If the URI has no "?", InStr returns 0 and Mid starts at 1, so the whole string is
        ' split; for "/Design/ChartView.xaml?RID=7&GID=3" the pieces are "RID=7" and "GID=3",
        ' giving RID "7" and MGID "3".
        For Each P As String In Split(Mid(Q, InStr(Q, "?") + 1), "&")
            ' Substring(4) drops the four-character prefix "RID=", and the next line drops "GID="
            ' the same way; any unrecognised pair is ignored.
            If P.StartsWith("RID=") Then RID = P.Substring(4)
            If P.StartsWith("GID=") Then MGID = P.Substring(4)
        Next
        ClearCmdB()
        CmdB.CommandText = "SELECT * FROM SYS_TEMPLATE_CHART WHERE RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.Clear()
        ' When no RID was in the URI, an empty string is bound instead of Nothing.
        CmdB.Parameters.AddWithValue("@RID", If(RID, ""))
        Dim Result As DbCommandExecuteResult = CmdB.Execute
        If Result.ErrMsg = "" Then
            ' With no matching row, every control keeps its XAML default and no message is shown.
            If Result.ReaderResult.Rows.Count > 0 Then
                IsChartGrid.IsChecked = Result.ReaderResult.Rows(0)("ISGRID")
                IsChartPos.IsChecked = Result.ReaderResult.Rows(0)("ISPOS")
                ' ISSINGLE is stored inverted relative to the check box, and SaveTemp writes Not
                ' IsSingle.IsChecked, so the two inversions must change together.
                IsSingle.IsChecked = Not Result.ReaderResult.Rows(0)("ISSINGLE")
                IsViewAngle.IsChecked = Result.ReaderResult.Rows(0)("ISANGLE")
                IsViewCDS.IsChecked = Result.ReaderResult.Rows(0)("ISCDS")
                IsViewVal.IsChecked = Result.ReaderResult.Rows(0)("ISVIEWVALUE")
                IsValue.IsChecked = Result.ReaderResult.Rows(0)("ISVALUE")
                IsData.IsChecked = Result.ReaderResult.Rows(0)("ISDATA")
                IsViewTip.IsChecked = Result.ReaderResult.Rows(0)("ISTIP")
                ISPercent.IsChecked = Result.ReaderResult.Rows(0)("ISPERCENT")
                IsAdvancedSearch.IsChecked = Result.ReaderResult.Rows(0)("ISAS")
                ' TYPEID and PALETTEID are stored as list positions, so reordering the items in
                ' either combo box changes the meaning of rows already saved.
                C_ChartType.SelectedIndex = Result.ReaderResult.Rows(0)("TYPEID")
                C_ChartPalette.SelectedIndex = Result.ReaderResult.Rows(0)("PALETTEID")
                T_ChartSQL.Text = Result.ReaderResult.Rows(0)("EXECSQL")
                T_ChartType.Text = Result.ReaderResult.Rows(0)("CIN")
                T_ChartSF.Text = Result.ReaderResult.Rows(0)("CDV")
                T_ChartSA.Text = Result.ReaderResult.Rows(0)("CDS")
                T_ChartCT.Text = Result.ReaderResult.Rows(0)("CTS")
                T_Remark.Text = Result.ReaderResult.Rows(0)("REMARK")
                ' LABELOFFSET holds "x,y" text; "5,-3" gives T_X 5 and T_Y -3, and SaveTemp writes
                ' it back in the same form.
                T_X.Value = Split(Result.ReaderResult.Rows(0)("LABELOFFSET"), ",").GetValue(0)
                T_Y.Value = Split(Result.ReaderResult.Rows(0)("LABELOFFSET"), ",").GetValue(1)
            End If
        Else
            C1.WPF.C1MessageBox.Show(Result.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
        ' Dropping the reader table lets the collection that follows reclaim the loaded rows.
        Result.ReaderResult = Nothing
        GC.Collect()
    End Sub

    Private Sub B_Close_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Close.Click
        ' Yes saves with type 2, which returns to Report only if the update succeeds. No returns
        ' without saving, and Cancel leaves the page open.
        C1.WPF.C1MessageBox.Show("是否保存后进行关闭？", MsgT1, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question, Sub(Type)
                                                                                                 If Type = MessageBoxResult.Yes Then
                                                                                                     SaveTemp(2) : Return
                                                                                                 ElseIf Type = MessageBoxResult.No Then
                                                                                                     NavigationService.Navigate(New System.Uri("/WelviTo;component/Report.xaml?GID=" & MGID, UriKind.Relative))
                                                                                                 End If
                                                                                             End Sub)
    End Sub

    Private Sub IsChartGrid_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsChartGrid.Click
        ' A thickness of 0.5 draws the major grid lines on both axes, and 0 hides them.
        If IsChartGrid.IsChecked Then
            CI.View.AxisX.MajorGridStrokeThickness = 0.5
            CI.View.AxisY.MajorGridStrokeThickness = 0.5
        Else
            CI.View.AxisX.MajorGridStrokeThickness = 0
            CI.View.AxisY.MajorGridStrokeThickness = 0
        End If
    End Sub

    Private Sub IsChartPos_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsChartPos.Click
        ' Alpha 255 shows the axis text in black, while alpha 0 makes it fully transparent, so
        ' labels disappear without changing the axis layout.
        If IsChartPos.IsChecked Then
            CI.View.AxisX.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
            CI.View.AxisY.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
        Else
            CI.View.AxisX.Foreground = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
            CI.View.AxisY.Foreground = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
        End If
    End Sub

    Private Sub IsViewAngle_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsViewAngle.Click
        If IsViewAngle.IsChecked Then
            ' A value of -50 tilts the X-axis annotations so that long category names can overlap
            ' less.
            CI.View.AxisX.AnnoAngle = -50
        Else
            CI.View.AxisX.AnnoAngle = 0
        End If
    End Sub

    Private Sub IsViewVal_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsViewVal.Click
        ShowTipValue()
    End Sub

    Private Sub IsValue_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsValue.Click
        ShowTipValue()
    End Sub

    Private Sub IsViewTip_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsViewTip.Click
        ShowTipValue()
    End Sub

    Private Sub ISPercent_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ISPercent.Click
        ShowTipValue()
    End Sub

    ''' <summary>
    ''' An empty BeginUpdate/EndUpdate batch makes CI refresh once without changing any property.
    ''' The four label and tooltip check boxes and the two offset spinners all rely on it.
    ''' </summary>
    Private Sub ShowTipValue()
        CI.BeginUpdate()
        CI.EndUpdate()
    End Sub

    Private Sub IsViewCDS_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsViewCDS.Click
    End Sub

    Private Sub B_Dictionary_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Dictionary.Click
        Dim c1w As New C1.WPF.C1Window
        ' Dictionary is a page-level control hosted as the window's content, not a collection
        ' type.
        Dim dr As New Dictionary
        ' The window takes its look from the application-wide C1WindowStyle resource, has a fixed
        ' size and shows no maximise or minimise buttons.
        c1w.Style = Application.Current.Resources("C1WindowStyle")
        c1w.Content = dr
        c1w.CenterOnScreen()
        c1w.IsActive = False
        c1w.IsResizable = False
        c1w.ShowMaximizeButton = False
        c1w.ShowMinimizeButton = False
        c1w.Header = "数据字典"
        c1w.HeaderFontSize = 14
        ' ShowModal blocks interaction with this page until the dictionary window is closed.
        c1w.ShowModal()
    End Sub

    Private Sub B_Property_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Property.Click
    End Sub

    Private Sub B_Preview_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Preview.Click
    End Sub

    Private Sub CDS_PlotElementLoaded(sender As Object, e As EventArgs)
    End Sub

    Private Sub StartStoryboard()
        If Tg Is Nothing = False Then
            ' sbScale is one shared application resource, so it is stopped before being retargeted
            ' to Tg and restarted.
            Dim sb As Storyboard = TryCast(Application.Current.Resources("sbScale"), Storyboard)
            sb.[Stop]()
            Storyboard.SetTarget(sb, Tg)
            sb.Begin()
        End If
    End Sub

    Private Sub B_Save_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Save.Click
        ' The checks run in a fixed order: source SQL, category field, series field and series
        ' name. The first empty box shows a warning and stops the save before the confirmation
        ' prompt.
        If T_ChartSQL.Text = "" Then
            C1.WPF.C1MessageBox.Show("请填写来源SQL！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_ChartType.Text = "" Then
            C1.WPF.C1MessageBox.Show("请填写分类字段！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_ChartSF.Text = "" Then
            C1.WPF.C1MessageBox.Show("请填写系列字段！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_ChartSA.Text = "" Then
            C1.WPF.C1MessageBox.Show("请填写系列名称！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        C1.WPF.C1MessageBox.Show("是否保存当前模板设置？", MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Question, Sub(Type)
                                                                                                 If Type = MessageBoxResult.Yes Then
                                                                                                     ' Type 1 saves and stays on this page.
                                                                                                     SaveTemp(1)
                                                                                                 End If
                                                                                             End Sub)
    End Sub

    Private Sub SaveTemp(ByVal Type As Integer)
        ClearCmdB()
        ' Every editable setting is written in one UPDATE keyed by RID. The parameters are bound
        ' by name, so the order of the AddWithValue calls need not follow the SET list.
        CmdB.CommandText = "UPDATE SYS_TEMPLATE_CHART Set ISSINGLE=@ISSINGLE,ISGRID=@ISGRID,ISPOS=@ISPOS,ISANGLE=@ISANGLE,ISVALUE=@ISVALUE,ISCDS=@ISCDS,LABELOFFSET=@LABELOFFSET,TYPEID=@TYPEID,PALETTEID=@PALETTEID,EXECSQL=@EXECSQL,CIN=@CIN,CDV=@CDV,CDS=@CDS,CTS=@CTS,ISDATA=@ISDATA,REMARK=@REMARK,ISTIP=@ISTIP,ISPERCENT=@ISPERCENT,ISVIEWVALUE=@ISVIEWVALUE,ISAS=@ISAS Where RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Parameters.Clear()
        ' This inversion mirrors the load, keeping ISSINGLE as the opposite of the check box.
        CmdB.Parameters.AddWithValue("@ISSINGLE", Not IsSingle.IsChecked)
        CmdB.Parameters.AddWithValue("@ISGRID", IsChartGrid.IsChecked)
        CmdB.Parameters.AddWithValue("@ISPOS", IsChartPos.IsChecked)
        CmdB.Parameters.AddWithValue("@ISANGLE", IsViewAngle.IsChecked)
        CmdB.Parameters.AddWithValue("@ISVIEWVALUE", IsViewVal.IsChecked)
        CmdB.Parameters.AddWithValue("@ISVALUE", IsValue.IsChecked)
        CmdB.Parameters.AddWithValue("@ISCDS", IsViewCDS.IsChecked)
        CmdB.Parameters.AddWithValue("@TYPEID", C_ChartType.SelectedIndex)
        CmdB.Parameters.AddWithValue("@PALETTEID", C_ChartPalette.SelectedIndex)
        CmdB.Parameters.AddWithValue("@EXECSQL", T_ChartSQL.Text)
        CmdB.Parameters.AddWithValue("@CIN", T_ChartType.Text)
        CmdB.Parameters.AddWithValue("@CDV", T_ChartSF.Text)
        CmdB.Parameters.AddWithValue("@CDS", T_ChartSA.Text)
        CmdB.Parameters.AddWithValue("@CTS", T_ChartCT.Text)
        CmdB.Parameters.AddWithValue("@ISDATA", IsData.IsChecked)
        CmdB.Parameters.AddWithValue("@REMARK", T_Remark.Text)
        CmdB.Parameters.AddWithValue("@ISTIP", IsViewTip.IsChecked)
        CmdB.Parameters.AddWithValue("@ISPERCENT", ISPercent.IsChecked)
        CmdB.Parameters.AddWithValue("@ISAS", IsAdvancedSearch.IsChecked)
        ' The offset is joined as "x,y" text so that the split in ChartView_Loaded can read it
        ' back into T_X and T_Y.
        CmdB.Parameters.AddWithValue("@LABELOFFSET", T_X.Value.ToString & "," & T_Y.Value.ToString)
        CmdB.Parameters.AddWithValue("@RID", If(RID, ""))
        Dim Result As DbCommandExecuteResult = CmdB.Execute()
        If Result.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show("保存设置完成！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            ' Only type 2, from the Close prompt, navigates back to Report after a successful
            ' save, passing MGID as GID.
            If Type = 2 Then
                NavigationService.Navigate(New System.Uri("/WelviTo;component/Report.xaml?GID=" & MGID, UriKind.Relative))
            End If
        Else
            ' On failure the page stays open with the edits intact, including when the Close
            ' prompt started the save.
            C1.WPF.C1MessageBox.Show(Result.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_Test_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Test.Click
    End Sub

    Private Sub IsData_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsData.Click
        ' Toggling ISDATA reuses the preview handler, with B_Preview passed as the sender.
        B_Preview_Click(B_Preview, New RoutedEventArgs)
    End Sub

    Private Sub CC3_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles CC3.LoadedRowHeaderPresenter
        Dim tblk As New TextBlock()
        ' Row indexes are zero-based, so the first row's header shows "1".
        tblk.Text = (e.Row.Index + 1).ToString()
        tblk.VerticalAlignment = System.Windows.VerticalAlignment.Center
        tblk.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        ' The header presenter's content is replaced each time a row header loads, so recycled
        ' rows show their current number.
        TryCast(e.Row.HeaderPresenter, ContentControl).Content = tblk
    End Sub

    Private Sub T_X_ValueChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_X.ValueChanged
        ' A change to either offset spinner goes through the ISVALUE path, which refreshes CI. The
        ' throwaway sender and arguments are not read.
        IsValue_Click(New CheckBox, New RoutedEventArgs)
    End Sub

    Private Sub T_Y_ValueChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_Y.ValueChanged
        IsValue_Click(New CheckBox, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Tg is created when the page is constructed, so StartStoryboard's null check passes and the
    ''' storyboard always has a target.
    ''' </summary>
    Private Tg As New TransformGroup

End Class
