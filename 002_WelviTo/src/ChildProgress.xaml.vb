Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.Wpf.Sqlite
Imports Norritia.WPF.Flow
Partial Public Class ChildProgress
    Inherits UserControl

    ''' <summary>
    ''' Set by the caller. RRID is the record whose flow steps (SYS_FLOWDETAIL rows) are shown.
    ''' </summary>
    Public W As C1Window
    Public RRID As String

    ''' <summary>
    ''' Shows the record's steps in the order they were created (an open step made in the second
    ''' another was done follows it), as the XAML's sample items look: a done step in the sample's
    ''' colour, an open one in orange, with its handler and dates as the tooltip; "结束" follows
    ''' when every step is done. T_State names the open steps.
    ''' </summary>
    Private Sub ChildProgress_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf ChildProgress_Loaded
        Dim Sample As NodeItem = FlowView.Children(0), EndLabel As NodeLabel = FlowView.Children(3)
        FlowView.Children.Clear()
        ClearCmdB()
        ' TNAME is the user who read or handled the step; UNAME lists the users an unread step is
        ' addressed to (UUID holds "id1,id2,").
        CmdB.CommandText = "SELECT F.NN,F.NT,F.SDATE,F.TDATE,T.USERNAME AS TNAME,(SELECT GROUP_CONCAT(U.USERNAME) FROM SYS_USER U WHERE F.UUID LIKE '%' || U.UUID || ',%') AS UNAME FROM SYS_FLOWDETAIL F LEFT JOIN SYS_USER T ON T.UUID=F.TUID WHERE F.RRID=@RRID ORDER BY F.SDATE,F.TDATE IS NULL,F.TDATE"
        CmdB.Parameters.AddWithValue("@RRID", RRID)
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdR As DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg <> "" Then
            C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim Rows = CmdR.ReaderResult.Rows
        Dim Open As String = ""
        For Each Row As DataRow In Rows
            Dim NT As Integer = Row("NT"), NN As String = Row("NN").ToString
            ' NN is "<report>-<node>"; the step shows the node.
            Dim Step1 As New NodeItem With {.Content = Mid(NN, InStr(NN, "-") + 1), .FlowDirection = Sample.FlowDirection, .Height = Sample.Height,
                .Padding = Sample.Padding, .FontSize = Sample.FontSize, .FontWeight = Sample.FontWeight, .Foreground = Sample.Foreground,
                .Background = Sample.Background, .Fill = If(NT = 2, Sample.Fill, Brushes.Orange)}
            Dim Who As String = If(NT = 0, Row("UNAME") & "", Row("TNAME") & "")
            Step1.ToolTip = NN & vbCrLf & Who & vbCrLf & Row("SDATE").ToString & If(NT = 2, " - " & Row("TDATE").ToString, "")
            ' The strip is disabled (IsEnabled="False"), so the tooltip must show on disabled items.
            ToolTipService.SetShowOnDisabled(Step1, True)
            If NT <> 2 Then Open &= If(Open = "", "", "，") & Step1.Content & "(" & Who & "，" & Application.Current.Resources(If(NT = 0, "P_TASK016", "P_TASK017")) & ")"
            If FlowView.Children.Count > 0 Then FlowView.Children.Add(New LineNode With {.Padding = New Thickness(0)})
            FlowView.Children.Add(Step1)
        Next
        If Rows.Count = 0 Then
            T_State.Text = Application.Current.Resources("C_Report091")
        ElseIf Open = "" Then
            FlowView.Children.Add(New LineNode With {.Padding = New Thickness(0)})
            FlowView.Children.Add(EndLabel)
            T_State.Text = "流程已结束"
        Else
            T_State.Text = "待办：" & Open
        End If
    End Sub
End Class
