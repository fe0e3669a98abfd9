' Shows the bulletins visible to the current user (KBModule.UUID) in a C1 data grid and opens
' ChildPublish windows to add, edit or view them. LoadData builds one of four query texts, chosen
' by KBModule.UserBulletin and KBModule.VerID. It runs the query through the shared KBModule.CmdB
' command and binds the rows to GridBulletin. Every ChildPublish window opened here calls
' ChildClose when it closes, which reloads the grid and clears the C flag that ViewBulletin sets.
' RS keeps the last viewed row index so the reload can reselect it, and buttons and context-menu
' items share the same handlers.
Option Explicit On
Imports System
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Imports C1.WPF
Imports C1.WPF.DataGrid

Imports System.Data.Wpf.Sqlite

Public Class ChildBulletin
    Inherits UserControl
    ''' <summary>
    ''' Host window of this control; CancelButton_Click closes it, so it must be assigned before
    ''' that button is used.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Set to 1 by ViewBulletin and reset to 0 by ChildClose; a row double-click opens a view only
    ''' while it is 0.
    ''' </summary>
    Private C As Integer
    ''' <summary>
    ''' Grid index of the last viewed row, reselected by LoadData; it starts at 0, so the first load
    ''' selects the top row if there is one.
    ''' </summary>
    Private RS As Integer
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub ChildBulletin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching keeps the setup and load from repeating if Loaded fires again, as it does each
        ' time the control re-enters the visual tree.
        RemoveHandler Me.Loaded, AddressOf ChildBulletin_Loaded
        ' Users without UserBulletin lose the add, edit and delete buttons and the matching menu
        ' items; the view, refresh and read-list entries stay.
        If KBModule.UserBulletin = False Then
            AddButton.Visibility = Visibility.Collapsed
            EditButton.Visibility = Visibility.Collapsed
            DelButton.Visibility = Visibility.Collapsed

            EditBulletinItem.Visibility = Visibility.Collapsed
            DelBulletinItem.Visibility = Visibility.Collapsed

        End If
        LoadData()
    End Sub
    Private Sub LoadData()
        ' With an empty UUID the method does nothing and the grid keeps its old rows.
        If KBModule.UUID <> "" Then
            GridBulletin.IsLoading = True
            ' ClearCmdB runs before each use of the shared CmdB command, which every query and
            ' delete in this control goes through.
            KBModule.ClearCmdB()
            ' Doubling single quotes keeps the UUID inside the quoted LIKE literal of the query
            ' texts below.
            Dim SafeUUID As String = Replace(KBModule.UUID, "'", "''")
            ' The UserBulletin queries also return expired bulletins and prefix their title with
            ' the C_Bulletin011 resource text; the other queries drop rows whose end date is
            ' before today.
            If KBModule.UserBulletin = True Then
                If KBModule.VerID = 1 Then
                    ' When VerID is 1 the query uses SQLite date(...,'localtime') and ||
                    ' concatenation; dates compare as yyyy-mm-dd text, so an EDATE of yesterday
                    ' sorts below today and gets the prefix.
                    KBModule.SQL = "SELECT ID,CUID,date(CDATE,'localtime') AS CDATE,Case When date(EDATE,'localtime') < date('NOW','localtime') THEN '" & CStr(Application.Current.Resources("C_Bulletin011")) & "'|| TITLE ELSE TITLE END AS TITLE,USERNAME,WINWIDTH,WINHEIGHT,(SELECT COUNT(*) FROM SYS_BULLETIN_READ WHERE BID=ID) AS THEREAD FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SafeUUID & "%' ORDER BY CDATE DESC"
                Else
                    ' Otherwise the SQL Server form is used: CONVERT style 23 gives yyyy-mm-dd
                    ' text, GETDATE supplies today and + joins the prefix to the title.
                    KBModule.SQL = "SELECT ID,CUID,CONVERT(VARCHAR(100), CDATE,23) AS CDATE,Case When Convert(Varchar(100),EDATE,23) < Convert(Varchar(100),GetDate(),23) THEN '" & CStr(Application.Current.Resources("C_Bulletin011")) & "'+ TITLE ELSE TITLE END AS TITLE,USERNAME,WINWIDTH,WINHEIGHT,(SELECT COUNT(*) FROM SYS_BULLETIN_READ WHERE BID=ID) AS THEREAD FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SafeUUID & "%' ORDER BY CDATE DESC"
                End If
            Else
                If KBModule.VerID = 1 Then
                    ' Same columns without the title prefix; the EDATE test in WHERE keeps
                    ' bulletins ending today or later.
                    KBModule.SQL = "SELECT ID,CUID,date(CDATE,'localtime') AS CDATE,TITLE,USERNAME,WINWIDTH,WINHEIGHT,(SELECT COUNT(*) FROM SYS_BULLETIN_READ WHERE BID=ID) AS THEREAD FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SafeUUID & "%' And date(EDATE,'localtime')  >= date('NOW','localtime')  ORDER BY CDATE DESC"
                Else
                    ' In every variant THEREAD counts the SYS_BULLETIN_READ rows whose BID is the
                    ' bulletin ID, and VIEWUSER only has to contain the UUID somewhere, since the
                    ' LIKE pattern is wrapped in %.
                    KBModule.SQL = "SELECT ID,CUID,CONVERT(VARCHAR(100), CDATE,23) AS CDATE,TITLE,USERNAME,WINWIDTH,WINHEIGHT,(SELECT COUNT(*) FROM SYS_BULLETIN_READ WHERE BID=ID) AS THEREAD FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SafeUUID & "%' And Convert(Varchar(100),EDATE,23) >= Convert(Varchar(100),GetDate(),23) ORDER BY CDATE DESC"
                End If
            End If
            KBModule.CmdB.CommandText = KBModule.SQL
            KBModule.CmdB.CommandType = DbCommandType.Text
            KBModule.CmdB.ExecuteType = DbExecuteType.Reader
            ' Success is judged by ErrMsg: an empty message means ReaderResult holds the rows to
            ' bind.
            Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute
            If R.ErrMsg = "" Then
                GridBulletin.ItemsSource = R.ReaderResult.Rows
                ' Guards the reselect, so an index past the end (for example RS = 5 with 3 rows)
                ' leaves the selection untouched.
                If R.ReaderResult.Rows.Count > RS Then
                    GridBulletin.SelectedIndex = RS
                End If
            Else
                C1MessageBox.Show(R.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End If
            ' IsLoading is cleared on both the success and the error path.
            GridBulletin.IsLoading = False
            ' Only the result's reference is dropped; the grid still reaches the rows through
            ' ItemsSource.
            R.ReaderResult = Nothing
            GC.Collect()
        End If
    End Sub
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        ' Opens an empty ChildPublish in a fixed 680 by 520 modal window with no row ID passed in.
        Dim DailyWindow As New C1Window
        Dim daily As New ChildPublish
        DailyWindow.Style = Application.Current.Resources("C1WindowStyle")
        DailyWindow.Header = CStr(Application.Current.Resources("C_Bulletin012"))
        daily.T = 1
        daily.W = DailyWindow
        DailyWindow.Width = 680
        DailyWindow.Height = 520
        DailyWindow.Content = daily
        DailyWindow.ShowMaximizeButton = False
        DailyWindow.ShowMinimizeButton = False
        DailyWindow.CenterOnScreen()
        ' Closing the window by any means reloads the list, so a saved bulletin appears without
        ' pressing refresh.
        AddHandler DailyWindow.Closed, Sub()
                                           ChildClose()
                                       End Sub
        DailyWindow.ShowModal()
    End Sub
    Private Sub EditButton_Click(sender As Object, e As RoutedEventArgs) Handles EditButton.Click
        ' Edit needs a selected row; that row's ID is handed to ChildPublish.
        If GridBulletin.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Bulletin013"), KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        Dim DailyWindow As New C1Window
        Dim daily As New ChildPublish
        DailyWindow.Style = Application.Current.Resources("C1WindowStyle")
        daily.ID = GridBulletin.SelectedItem.Item("ID").ToString
        daily.T = 2
        daily.W = DailyWindow
        DailyWindow.Width = 680
        DailyWindow.Height = 520
        ' Stored WINWIDTH and WINHEIGHT override the 680 by 520 default only when positive; for
        ' example, 800 and 0 give an 800 by 520 window. The values are compared and assigned
        ' late-bound from the row.
        If GridBulletin.SelectedItem.Item("WINWIDTH") IsNot Nothing Then
            If GridBulletin.SelectedItem.Item("WINWIDTH") > 0 Then
                DailyWindow.Width = GridBulletin.SelectedItem.Item("WINWIDTH")
            End If
        End If
        If GridBulletin.SelectedItem.Item("WINHEIGHT") IsNot Nothing Then
            If GridBulletin.SelectedItem.Item("WINHEIGHT") > 0 Then
                DailyWindow.Height = GridBulletin.SelectedItem.Item("WINHEIGHT")
            End If
        End If
        DailyWindow.Content = daily

        DailyWindow.ShowMaximizeButton = False
        DailyWindow.ShowMinimizeButton = False
        DailyWindow.Header = CStr(Application.Current.Resources("C_Bulletin014"))
        DailyWindow.CenterOnScreen()
        AddHandler DailyWindow.Closed, Sub()
                                           ChildClose()
                                       End Sub
        DailyWindow.ShowModal()
    End Sub
    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs) Handles RefreshButton.Click
        LoadData()
    End Sub
    Private Sub ViewButton_Click(sender As Object, e As RoutedEventArgs) Handles ViewButton.Click
        ViewBulletin()
    End Sub
    Private Sub DelButton_Click(sender As Object, e As RoutedEventArgs) Handles DelButton.Click
        If GridBulletin.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Bulletin015"), KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        ' Deletion is refused unless the current UUID is the fixed identifier in this test or
        ' equals the row's creator CUID.
        If KBModule.UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" AndAlso KBModule.UUID <> GridBulletin.SelectedItem.Item("CUID").ToString Then
            C1MessageBox.Show(Application.Current.Resources("C_Bulletin016"), KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        ' The callback deletes only when it receives 6; any other answer leaves the row, and a
        ' successful delete refreshes the grid through LoadData.
        C1MessageBox.Show(Application.Current.Resources("C_Bulletin017"), KBModule.MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(R As Integer)
                                                                                                                                                  If R = 6 Then
                                                                                                                                                      KBModule.ClearCmdB()
                                                                                                                                                      ' The quote-doubled row ID goes into a LIKE
                                                                                                                                                      ' comparison with no wildcards added by this code.
                                                                                                                                                      KBModule.CmdB.CommandText = "DELETE FROM SYS_BULLETIN WHERE ID LIKE'" & Replace(GridBulletin.SelectedItem.Item("ID").ToString, "'", "''") & "'"
                                                                                                                                                      KBModule.CmdB.CommandType = DbCommandType.Text
                                                                                                                                                      KBModule.CmdB.ExecuteType = DbExecuteType.NonQuery
                                                                                                                                                      Dim R2 As DbCommandExecuteResult = KBModule.CmdB.Execute
                                                                                                                                                      If R2.ErrMsg = "" Then
                                                                                                                                                          LoadData()
                                                                                                                                                      Else
                                                                                                                                                          C1MessageBox.Show(R2.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                                                                                                                                                      End If
                                                                                                                                                  End If
                                                                                                                                              End Sub)
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
    ''' <summary>
    ''' Closed handler of every ChildPublish window opened here: it reloads the grid, which
    ''' reselects row RS, and re-enables double-click viewing.
    ''' </summary>
    Private Sub ChildClose()
        LoadData()
        C = 0
    End Sub
    Private Sub Presenter_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' ClickCount 2 marks the second click of a double-click; it is ignored while C is 1.
        If e.ClickCount = 2 And C = 0 Then
            ViewBulletin()
        End If
    End Sub


    Private Sub ViewBulletin()
        ' The View button, the context menu and row double-clicks share this path, and all of them
        ' need a selection.
        If GridBulletin.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Bulletin004"), KBModule.MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim ID As String = GridBulletin.SelectedItem.Item("ID").ToString
        ' Saving the index before opening lets the reload on close put the selection back on this
        ' row.
        RS = GridBulletin.SelectedIndex
        C = 1
        Dim DailyWindow As New C1Window
        Dim daily As New ChildPublish
        DailyWindow.Style = Application.Current.Resources("C1WindowStyle")
        daily.T = 3
        daily.ID = ID
        daily.W = DailyWindow
        DailyWindow.Width = 680
        DailyWindow.Height = 520
        ' Same size rule as in EditButton_Click.
        If GridBulletin.SelectedItem.Item("WINWIDTH") IsNot Nothing Then
            If GridBulletin.SelectedItem.Item("WINWIDTH") > 0 Then
                DailyWindow.Width = GridBulletin.SelectedItem.Item("WINWIDTH")
            End If
        End If
        If GridBulletin.SelectedItem.Item("WINHEIGHT") IsNot Nothing Then
            If GridBulletin.SelectedItem.Item("WINHEIGHT") > 0 Then
                DailyWindow.Height = GridBulletin.SelectedItem.Item("WINHEIGHT")
            End If
        End If
        DailyWindow.Content = daily
        DailyWindow.ShowMaximizeButton = False
        DailyWindow.ShowMinimizeButton = False
        DailyWindow.Header = CStr(Application.Current.Resources("C_Bulletin005"))
        DailyWindow.CenterOnScreen()
        AddHandler DailyWindow.Closed, Sub()
                                           ChildClose()
                                       End Sub
        DailyWindow.ShowModal()
    End Sub

    Private Sub GridBulletin_LoadedRowPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles GridBulletin.LoadedRowPresenter
        ' Removing first keeps one handler per presenter when the grid loads the same presenter
        ' again, so one double-click cannot open the view twice.
        RemoveHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf Presenter_MouseLeftButtonDown
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf Presenter_MouseLeftButtonDown
    End Sub

    Private Sub ViewBulletinItem_Click(sender As Object, e As RoutedEventArgs) Handles ViewBulletinItem.Click
        Call ViewBulletin()
    End Sub

    Private Sub EditBulletinItem_Click(sender As Object, e As RoutedEventArgs) Handles EditBulletinItem.Click
        ' Menu items reuse the button handlers, so they get the same selection and permission
        ' checks.
        Call EditButton_Click(EditButton, New RoutedEventArgs)
    End Sub

    Private Sub DelBulletinItem_Click(sender As Object, e As RoutedEventArgs) Handles DelBulletinItem.Click
        Call DelButton_Click(DelButton, New RoutedEventArgs)
    End Sub

    Private Sub LoadBulletinItem_Click(sender As Object, e As RoutedEventArgs) Handles LoadBulletinItem.Click
        Call LoadData()
    End Sub

    Private Sub ReadBulletinItem_Click(sender As Object, e As RoutedEventArgs) Handles ReadBulletinItem.Click
        ' With no selection this menu item does nothing and shows no message.
        If GridBulletin.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim ID As String = GridBulletin.SelectedItem.Item("ID").ToString
        KBModule.ClearCmdB()
        ' Lists who read the selected bulletin as one "USERNAME [date]" entry per
        ' SYS_BULLETIN_READ row, with READTIME turned into a local date by DATE(...,'localtime').
        KBModule.CmdB.CommandText = "SELECT USERNAME,DATE(READTIME,'localtime') AS READTIME FROM SYS_BULLETIN_READ WHERE BID = '" & Replace(ID, "'", "''") & "'"
        KBModule.CmdB.CommandType = DbCommandType.Text
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute
        If R.ErrMsg = "" Then
            Dim CLB As New C1ListBox
            CLB.FontFamily = New FontFamily("SimSun")
            CLB.FontSize = 12
            ' The 1-based loop reads Rows(N - 1); with zero rows the list stays empty but the
            ' window still opens.
            For N As Integer = 1 To R.ReaderResult.Rows.Count
                Dim CLBI As New C1ListBoxItem
                CLBI.Content = R.ReaderResult.Rows(N - 1)("USERNAME") + " [" + R.ReaderResult.Rows(N - 1)("READTIME") + "]"
                CLB.Items.Add(CLBI)
            Next
            ' This window has no Closed handler, so closing it does not reload the grid.
            Dim TW As New C1Window With {.Style = Application.Current.Resources("C1WindowStyle")}
            TW.Header = CStr(Application.Current.Resources("P_Bulletin039"))
            TW.Content = CLB
            TW.ShowMaximizeButton = False
            TW.ShowMinimizeButton = False
            TW.Width = 300
            TW.Height = 200
            TW.CenterOnScreen()
            TW.ShowModal()
        Else
            C1MessageBox.Show(R.ErrMsg, KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
        End If
    End Sub

End Class
