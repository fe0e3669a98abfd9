' Lets the user configure a home-page layout: a list of column widths, a list of row heights, and
' a list of plugin tiles from SYS_PLUGIN, each placed by start row, start column and spans. On
' load the COL and ROW entries of SYS_HOME_GRID fill GridGDL and GridGDH, and LoadGridCJ fills
' GridCJ; LoadGridCJ runs again after every successful add, delete or save. Adding a tile takes
' several steps: pick a type in C_PLUGINTYPE, pick its source with B_Sel (a file dialog or the
' S_ImageGroup picker panel), confirm the picker with B_IGOK, which stores the choice in
' T_State.Tag, then press B_Add to insert. S_ImageGroup.Tag holds the picker mode: 1 means
' choosing for a new tile, 2 means editing the GridCJ row that GX selected, and B_IGOK branches on
' it. All database work goes through the shared CmdB object, which ClearCmdB resets before each
' command is built.
Imports Microsoft.Win32
Imports System.Data.Wpf.Sqlite
Imports C1.WPF.DataGrid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports C1.WPF

Public Class ChildHomeSet

    ''' <summary>
    ''' Window that hosts this control; B_Close calls W.Close, so the opener must assign W before
    ''' the close button is used or the click throws a NullReferenceException.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' The handler detaches itself first because WPF can raise Loaded again when the element
    ''' re-enters the visual tree; a second run would remove more combo items or fail on indexes
    ''' that no longer exist.
    ''' </summary>
    Private Sub ChildHomeSet_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf ChildHomeSet_Loaded
        ' For these VerID values only the first two plugin types stay; indexes 6 down to 2 are
        ' removed from the highest first, because removing index 2 first would shift item 3 into
        ' slot 2 and the later calls would hit the wrong items. Column 10 of GridCJ is hidden for
        ' the same versions.
        If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
            C_PLUGINTYPE.Items.RemoveAt(6)
            C_PLUGINTYPE.Items.RemoveAt(5)
            C_PLUGINTYPE.Items.RemoveAt(4)
            C_PLUGINTYPE.Items.RemoveAt(3)
            C_PLUGINTYPE.Items.RemoveAt(2)
            GridCJ.Columns(10).Visibility = Windows.Visibility.Collapsed
        End If

        ClearCmdB()
        ' Column widths come from the COL rows. B_Ok writes row i of GridGDL back to NUMBER=i, so
        ' the order of these rows must match NUMBER 1, 2, 3 and so on for each width to return to
        ' its own record.
        CmdB.CommandText = "SELECT NUMBER,WHLEN FROM SYS_HOME_GRID WHERE TYPE='COL'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
        ' An empty ErrMsg marks success; every command result in this control is checked this way,
        ' and on failure only a message box is shown.
        If dbcer.ErrMsg = "" Then
            ' ToList copies the row references into a new list, so the grid stays bound after
            ' ReaderResult is cleared below.
            GridGDL.ItemsSource = dbcer.ReaderResult.Rows.ToList
        Else
            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        ' Dropping the reader result before dbcer is reused lets the forced collection reclaim the
        ' loaded table.
        dbcer.ReaderResult = Nothing
        GC.Collect()

        ClearCmdB()
        ' Row heights follow the same pattern into GridGDH; B_Ok writes them back by position to
        ' NUMBER=i just as it does for columns.
        CmdB.CommandText = "SELECT NUMBER,WHLEN FROM SYS_HOME_GRID WHERE TYPE='ROW'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        dbcer = CmdB.Execute()
        If dbcer.ErrMsg = "" Then
            GridGDH.ItemsSource = dbcer.ReaderResult.Rows.ToList
        Else
            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        dbcer.ReaderResult = Nothing
        GC.Collect()

        ' The plugin list loads last, after both size grids.
        LoadGridCJ()

    End Sub

    ''' <summary>
    ''' Reloads every plugin row into GridCJ, ordered by SEQ. Because ItemsSource is replaced, any
    ''' GridCJ edits not yet saved by B_Ok disappear from view each time this runs after an add,
    ''' delete or save.
    ''' </summary>
    Private Sub LoadGridCJ()
        ClearCmdB()
        ' The same VerID values that trim the type list at load also limit the query to four
        ' plugin types; other versions list every row in SYS_PLUGIN.
        If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
            CmdB.CommandText = "SELECT * FROM SYS_PLUGIN WHERE PLUGINTYPE='BULLETIN' Or PLUGINTYPE='TASK' OR PLUGINTYPE='IMAGE' OR PLUGINTYPE='IMAGEGROUP' ORDER BY SEQ"
        Else
            CmdB.CommandText = "SELECT * FROM SYS_PLUGIN  ORDER BY SEQ"
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
        If dbcer.ErrMsg = "" Then
            GridCJ.ItemsSource = dbcer.ReaderResult.Rows.ToList
        Else
            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        dbcer.ReaderResult = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Gives each row header a 1-based number; B_Preview labels each tile with the same number, so
    ''' a preview tile can be matched to its grid row.
    ''' </summary>
    Private Sub GridCJ_LoadedRowHeaderPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles GridCJ.LoadedRowHeaderPresenter
        Dim t As New TextBlock
        t.Text = (e.Row.Index + 1).ToString
        t.VerticalAlignment = Windows.VerticalAlignment.Center
        t.HorizontalAlignment = Windows.HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = t
    End Sub

    ''' <summary>
    ''' Draws one coloured block in G_Demo for each enabled plugin row, so the layout can be checked
    ''' before saving. ROWS and COLS are stored 1-based, while Grid rows and columns are 0-based,
    ''' hence the minus one. For example, ROWS=2 with ROWC=3 places the block at Grid row 1,
    ''' spanning Grid rows 1 to 3. ROWC and COLC are used directly as spans.
    ''' </summary>
    Private Sub B_Preview_Click(sender As Object, e As RoutedEventArgs) Handles B_Preview.Click
        Dim ran As New Random
        ' Clearing first keeps blocks from an earlier preview from piling up.
        G_Demo.Children.Clear()
        Dim C As Integer = GridCJ.Viewport.Rows.Count
        For i As Integer = 1 To C
            ' Only rows whose ISENABLE equals True get a block; the row still takes its number i,
            ' so the labels keep matching the row headers even when some rows are skipped.
            If GridCJ.Viewport.Rows(i - 1).DataItem("ISENABLE") = True Then
                Dim s As New StackPanel
                Dim t As New TextBlock
                t.Text = i.ToString
                t.FontSize = 22
                t.FontWeight = FontWeights.Bold
                t.Margin = New Thickness(0)
                ' Each block gets a random opaque colour so that overlapping or adjacent tiles can
                ' be told apart. One Random instance serves the whole click.
                s.Background = New SolidColorBrush(Color.FromArgb(255, ran.Next(255), ran.Next(255), ran.Next(255)))
                s.Children.Add(t)
                Grid.SetRow(s, GridCJ.Rows(i - 1).DataItem("ROWS") - 1)
                Grid.SetRowSpan(s, GridCJ.Rows(i - 1).DataItem("ROWC"))
                Grid.SetColumn(s, GridCJ.Rows(i - 1).DataItem("COLS") - 1)
                Grid.SetColumnSpan(s, GridCJ.Rows(i - 1).DataItem("COLC"))
                G_Demo.Children.Add(s)
                ' This pause runs on the UI thread for each enabled tile, so ten enabled tiles
                ' hold the window for about half a second before the preview appears.
                System.Threading.Thread.Sleep(50)

            End If
        Next
    End Sub

    ''' <summary>
    ''' After a Yes answer, builds one batch holding an update for every column width, every row
    ''' height and every plugin row, then runs it with a single Execute of Transaction type. Nothing
    ''' is written when the user answers No.
    ''' </summary>
    Private Sub B_Ok_Click(sender As Object, e As RoutedEventArgs) Handles B_Ok.Click
        C1MessageBox.Show(Application.Current.Resources("C_HOME079"), MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, New System.Action(Of System.Windows.MessageBoxResult)(
                        Sub(Type As System.Windows.MessageBoxResult)
                            If Type = System.Windows.MessageBoxResult.Yes Then
                                ClearCmdB()
                                CmdB.CommandText = "A"
                                CmdB.CommandType = DbCommandType.Text
                                CmdB.ExecuteType = DbExecuteType.Transaction
                                Dim t As TransactionItem
                                Dim c As Integer = GridGDL.Rows.Count
                                ' The NUMBER key comes from the loop position, not from the row
                                ' data: with three rows in GridGDL the updates target NUMBER 1, 2
                                ' and 3 in that order.
                                For i As Integer = 1 To c
                                    t = New TransactionItem
                                    t.CommandText = "UPDATE SYS_HOME_GRID SET WHLEN=@WHLEN WHERE TYPE='COL' AND NUMBER=" & i.ToString
                                    t.Parameters.Clear()
                                    ' WHLEN is passed as it stands in the bound row; no range
                                    ' check is made here.
                                    t.Parameters.AddWithValue("@WHLEN", GridGDL.Rows(i - 1).DataItem("WHLEN"))
                                    t.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(t)
                                Next
                                c = GridGDH.Rows.Count
                                For i As Integer = 1 To c
                                    t = New TransactionItem
                                    t.CommandText = "UPDATE SYS_HOME_GRID SET WHLEN=@WHLEN WHERE TYPE='ROW' AND NUMBER=" & i.ToString
                                    t.Parameters.Clear()
                                    t.Parameters.AddWithValue("@WHLEN", GridGDH.Rows(i - 1).DataItem("WHLEN"))
                                    t.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(t)
                                Next
                                ' Each plugin row is rewritten in full by ID: enabled flag, start
                                ' row and column, spans, SEQ, RID and WH. IID is not part of this
                                ' update, which is why B_IGOK writes IID changes straight to the
                                ' database.
                                c = GridCJ.Rows.Count
                                For i As Integer = 1 To c
                                    t = New TransactionItem
                                    t.CommandText = "UPDATE SYS_PLUGIN SET ISENABLE=@ISENABLE,ROWS=@ROWS,ROWC=@ROWC,COLS=@COLS,COLC=@COLC,SEQ=@SEQ,RID=@RID,WH=@WH WHERE ID=@ID"
                                    t.Parameters.Clear()
                                    t.Parameters.AddWithValue("@ISENABLE", GridCJ.Rows(i - 1).DataItem("ISENABLE"))
                                    t.Parameters.AddWithValue("@ROWS", GridCJ.Rows(i - 1).DataItem("ROWS"))
                                    t.Parameters.AddWithValue("@ROWC", GridCJ.Rows(i - 1).DataItem("ROWC"))
                                    t.Parameters.AddWithValue("@COLS", GridCJ.Rows(i - 1).DataItem("COLS"))
                                    t.Parameters.AddWithValue("@COLC", GridCJ.Rows(i - 1).DataItem("COLC"))
                                    t.Parameters.AddWithValue("@SEQ", GridCJ.Rows(i - 1).DataItem("SEQ"))
                                    t.Parameters.AddWithValue("@RID", GridCJ.Rows(i - 1).DataItem("RID"))
                                    t.Parameters.AddWithValue("@WH", GridCJ.Rows(i - 1).DataItem("WH"))
                                    ' The ID goes in as a string, the same form B_Add gives it
                                    ' when it stores Guid.NewGuid.ToString.
                                    t.Parameters.AddWithValue("@ID", GridCJ.Rows(i - 1).DataItem("ID").ToString)
                                    t.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(t)
                                Next
                                ' The single Execute sends all the queued items. On failure the
                                ' error title gets code E0041 appended.
                                Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                                If dbcer.ErrMsg = "" Then
                                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME080"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                                    ' Only the plugin grid is reloaded; GridGDL and GridGDH keep
                                    ' their current lists.
                                    LoadGridCJ()
                                Else
                                    C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3 & "E0041", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                End If


                            End If
                        End Sub))

    End Sub

    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        W.Close()
    End Sub

    ''' <summary>
    ''' Inserts a new plugin tile from the type chosen in C_PLUGINTYPE and the source stored in
    ''' T_State.Tag. B_Sel sets that tag for images, and B_IGOK sets it for every picker-based type.
    ''' </summary>
    Private Sub B_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Add.Click

        If C_PLUGINTYPE.SelectedIndex = -1 Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME081"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        ' T_State.Tag is cleared whenever a new type is chosen, so this check makes the user pick
        ' a source again for the current type.
        If T_State.Tag Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME082"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        ' The new tile is placed last in the SEQ order: if the highest SEQ is 7 the new row gets
        ' 8. tn stays 3 only when the query returns no rows at all.
        Dim tn As Integer = 3
        ClearCmdB()
        CmdB.CommandText = "SELECT MAX(SEQ) FROM SYS_PLUGIN"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
        If dbcer.ErrMsg = "" Then
            If dbcer.ReaderResult.Rows.Count > 0 Then
                tn = dbcer.ReaderResult.Rows(0).Item(0) + 1
            End If
            dbcer.ReaderResult = Nothing
            dbcer = Nothing
            GC.Collect()

        Else
            ' If the SEQ lookup fails, nothing is inserted.
            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3 & "E0060")
            Return
        End If

        ClearCmdB()
        CmdB.CommandText = "A"

        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction

        ' A new GUID string becomes the plugin ID and also the PID of its SYS_IMAGE row; B_Del and
        ' GX both find the image through this shared key.
        Dim ID As String = Guid.NewGuid.ToString
        Dim rid As String = ""
        Dim iid As String = ""

        Dim t As TransactionItem
        ' For IMAGE, the image bytes go into SYS_IMAGE in the same batch, queued ahead of the
        ' plugin insert. RID and IID stay empty strings for this type.
        If C_PLUGINTYPE.SelectedItem.Tag = "IMAGE" Then
            t = New TransactionItem
            t.CommandText = "INSERT INTO SYS_IMAGE(PID,IMAGEDATA) VALUES(@PID,@IMAGEDATA)"
            t.Parameters.Clear()
            t.Parameters.AddWithValue("@PID", ID)
            t.Parameters.AddWithValue("@IMAGEDATA", T_State.Tag)
            t.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(t)
        End If

        ' Every branch inserts an enabled tile at row 1, column 1 with a 1 by 1 span and SEQ=tn;
        ' WH is 300 for CHARTGROUP and 0 otherwise. The branches differ mainly in which of RID and
        ' IID receives the picked value.
        t = New TransactionItem
        If C_PLUGINTYPE.SelectedItem.Tag = "IMAGE" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "IMAGEGROUP" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
            ' IMAGEGROUP stores the C_Orientation item's tag in RID and the comma-separated image
            ' plugin IDs from B_IGOK in IID.
            rid = C_Orientation.SelectedItem.Tag
            iid = T_State.Tag
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "CHART" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
            ' CHART stores the one selected chart-template RID in RID and leaves IID empty.
            rid = T_State.Tag
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "CHARTGROUP" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,300)"
            ' CHARTGROUP stores the orientation in RID and the comma-separated template RIDs in
            ' IID.
            rid = C_Orientation.SelectedItem.Tag
            iid = T_State.Tag
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "VIDEO" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
            ' VIDEO puts the stored tag in IID and leaves RID empty.
            iid = T_State.Tag
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "DATA" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
            ' DATA stores the selected template RID in RID, the same as CHART.
            rid = T_State.Tag
        ElseIf C_PLUGINTYPE.SelectedItem.Tag = "EXCEL" Then
            t.CommandText = "INSERT INTO SYS_PLUGIN(ID,PLUGINTYPE,ISENABLE,ROWS,ROWC,COLS,COLC,SEQ,RID,IID,WH) VALUES(@ID,@PLUGINTYPE,'1',1,1,1,1," & tn & ",@RID,@IID,0)"
            ' EXCEL also stores its template RID in RID, but that RID comes from SYS_TEMPLATE
            ' rather than SYS_TEMPLATE_CHART.
            rid = T_State.Tag
        End If

        t.CommandType = DbCommandType.Text
        t.Parameters.Clear()
        t.Parameters.AddWithValue("@ID", ID)
        ' The stored PLUGINTYPE is the combo item's Tag, the same string that every type check in
        ' this control compares against.
        t.Parameters.AddWithValue("@PLUGINTYPE", C_PLUGINTYPE.SelectedItem.Tag)
        t.Parameters.AddWithValue("@RID", rid)
        t.Parameters.AddWithValue("@IID", iid)
        CmdB.Transaction.Add(t)
        dbcer = CmdB.Execute()

        If dbcer.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME083"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            LoadGridCJ()
            ' Clearing the selection raises SelectedItemChanged with a null NewValue, which
            ' disables B_Sel and C_Orientation and blanks T_State.Text; T_State.Tag itself is
            ' reset only at the next non-null selection.
            C_PLUGINTYPE.SelectedIndex = -1
        Else
            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' Starts source selection for the chosen type. B_Sel is enabled only after a type has been
    ''' selected, which is why SelectedItem is read here without a null check.
    ''' </summary>
    Private Sub B_Sel_Click(sender As Object, e As RoutedEventArgs) Handles B_Sel.Click
        If C_PLUGINTYPE.SelectedItem.Tag = "IMAGE" Then
            Dim openFileDialog As New OpenFileDialog
            openFileDialog.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
            openFileDialog.Multiselect = False
            Try
                ' ShowDialog returns Nothing when the dialog is cancelled, so only an explicit
                ' True continues.
                If openFileDialog.ShowDialog() = True Then
                    Dim bi As BitmapImage = New BitmapImage
                    bi.StreamSource = openFileDialog.OpenFile
                    ' OpenFile is called again to get a fresh stream, and StreamToBytes turns it
                    ' into the byte array that B_Add later writes to SYS_IMAGE.IMAGEDATA. No
                    ' picker panel is involved for IMAGE.
                    Dim imageData As Byte() = StreamToBytes(openFileDialog.OpenFile)
                    T_State.Tag = imageData
                    T_State.Text = Application.Current.Resources("C_HOME085")
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, "提示！", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
            Return
        End If

        ' IMAGEGROUP offers only the IMAGE tiles currently loaded in GridCJ, one checkbox each,
        ' labelled with the SEQ and tagged with the ID; an image tile must exist before it can be
        ' grouped. Tag 1 tells B_IGOK this choice is for a new tile.
        If C_PLUGINTYPE.SelectedItem.Tag = "IMAGEGROUP" Then

            S_ImageGroup.Visibility = Windows.Visibility.Visible
            S_ImageGroup.Tag = 1
            L_Image.Items.Clear()
            Dim C As Integer = GridCJ.Rows.Count
            For i = 1 To C
                If GridCJ.Rows(i - 1).DataItem("PLUGINTYPE") = "IMAGE" Then
                    Dim cb As New CheckBox
                    cb.Content = GridCJ.Rows(i - 1).DataItem("SEQ")
                    cb.Tag = GridCJ.Rows(i - 1).DataItem("ID")
                    L_Image.Items.Add(cb)

                End If
            Next

            Return
        End If

        ' CHART lists the enabled chart templates as radio buttons; the shared GroupName lets only
        ' one be checked, so B_IGOK gets a single RID.
        If C_PLUGINTYPE.SelectedItem.Tag = "CHART" Then
            S_ImageGroup.Visibility = Windows.Visibility.Visible
            S_ImageGroup.Tag = 1
            L_Image.Items.Clear()
            ClearCmdB()
            CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
            If dbcer.ErrMsg = "" Then
                Dim C As Integer = dbcer.ReaderResult.Rows.Count
                For i = 1 To C
                    Dim rb As New RadioButton
                    rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                    rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")

                    rb.GroupName = "A"
                    L_Image.Items.Add(rb)
                Next
            Else
                C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            dbcer.ReaderResult = Nothing
            GC.Collect()
            Return
        End If

        ' CHARTGROUP lists the same templates as checkboxes, so several RIDs can be chosen and
        ' B_IGOK joins them with commas.
        If C_PLUGINTYPE.SelectedItem.Tag = "CHARTGROUP" Then
            S_ImageGroup.Visibility = Windows.Visibility.Visible
            S_ImageGroup.Tag = 1
            L_Image.Items.Clear()
            ClearCmdB()
            CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
            If dbcer.ErrMsg = "" Then
                Dim C As Integer = dbcer.ReaderResult.Rows.Count
                For i = 1 To C
                    Dim cb As New CheckBox
                    cb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                    cb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                    L_Image.Items.Add(cb)
                Next
            Else
                C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            dbcer.ReaderResult = Nothing
            GC.Collect()
            Return
        End If

        ' VIDEO opens no picker and leaves T_State unchanged.
        If C_PLUGINTYPE.SelectedItem.Tag = "VIDEO" Then
            Try
                Dim msg As String = Application.Current.Resources("C_HOME086")
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try

            Return
        End If


        ' DATA offers only chart templates that have ISDATA='1', one pick allowed.
        If C_PLUGINTYPE.SelectedItem.Tag = "DATA" Then
            S_ImageGroup.Visibility = Windows.Visibility.Visible
            S_ImageGroup.Tag = 1
            L_Image.Items.Clear()
            ClearCmdB()
            CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' AND ISDATA='1' ORDER BY TEMPLATENUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
            If dbcer.ErrMsg = "" Then
                Dim C As Integer = dbcer.ReaderResult.Rows.Count
                For i = 1 To C
                    Dim rb As New RadioButton
                    rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                    rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                    rb.GroupName = "A"
                    L_Image.Items.Add(rb)
                Next
            Else
                C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            dbcer.ReaderResult = Nothing
            GC.Collect()
            Return
        End If

        ' EXCEL draws its single-choice list from SYS_TEMPLATE instead of the chart template
        ' table.
        If C_PLUGINTYPE.SelectedItem.Tag = "EXCEL" Then
            S_ImageGroup.Visibility = Windows.Visibility.Visible
            S_ImageGroup.Tag = 1
            L_Image.Items.Clear()
            ClearCmdB()
            CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
            If dbcer.ErrMsg = "" Then
                Dim C As Integer = dbcer.ReaderResult.Rows.Count
                For i = 1 To C
                    Dim rb As New RadioButton
                    rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                    rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                    rb.GroupName = "A"
                    L_Image.Items.Add(rb)
                Next
            Else
                C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            dbcer.ReaderResult = Nothing
            GC.Collect()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected plugin row and any SYS_IMAGE rows keyed to its ID, both in one batch
    ''' after a Yes answer. BULLETIN and TASK tiles are refused with the same warning.
    ''' </summary>
    Private Sub B_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_Del.Click
        If GridCJ.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME090"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        If GridCJ.SelectedItem.Item("PLUGINTYPE") = "BULLETIN" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME091"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        If GridCJ.SelectedItem.Item("PLUGINTYPE") = "TASK" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME091"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If


        ' The ID is read before the dialog opens because the callback runs later, when the grid
        ' selection may already have changed.
        Dim ID As String = GridCJ.SelectedItem.Item("ID")

        C1MessageBox.Show(Application.Current.Resources("C_HOME092"), MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, New System.Action(Of System.Windows.MessageBoxResult)(
                          Sub(Type As System.Windows.MessageBoxResult)
                              If Type = System.Windows.MessageBoxResult.Yes Then
                                  ClearCmdB()
                                  CmdB.CommandText = "A"
                                  CmdB.CommandType = DbCommandType.Text
                                  CmdB.ExecuteType = DbExecuteType.Transaction
                                  Dim t As TransactionItem = New TransactionItem
                                  t.CommandText = "DELETE FROM SYS_PLUGIN WHERE ID=@ID"
                                  t.Parameters.AddWithValue("@ID", ID)
                                  t.CommandType = DbCommandType.Text
                                  CmdB.Transaction.Add(t)
                                  t = New TransactionItem
                                  ' The image delete is queued for every type; it matches rows
                                  ' only where B_Add stored an image under this ID.
                                  t.CommandText = "DELETE FROM SYS_IMAGE WHERE PID=@PID"
                                  t.Parameters.AddWithValue("@PID", ID)
                                  t.CommandType = DbCommandType.Text
                                  CmdB.Transaction.Add(t)
                                  Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                                  If dbcer.ErrMsg = "" Then
                                      C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME093"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                                      LoadGridCJ()

                                  Else
                                      C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                  End If
                              End If
                          End Sub))
    End Sub

    ''' <summary>
    ''' Resets the source controls each time the type changes: B_Sel is enabled for every type
    ''' listed below, and C_Orientation only for the two group types, since only those store an
    ''' orientation in RID.
    ''' </summary>
    Private Sub C_PLUGINTYPE_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles C_PLUGINTYPE.SelectedItemChanged
        C_Orientation.IsEnabled = False
        B_Sel.IsEnabled = False
        T_State.Text = ""

        If Not e.NewValue Is Nothing Then
            If e.NewValue.Tag = "IMAGE" Or e.NewValue.Tag = "CHART" Or e.NewValue.Tag = "VIDEO" Or e.NewValue.Tag = "DATA" Or e.NewValue.Tag = "EXCEL" Then
                B_Sel.IsEnabled = True
            ElseIf e.NewValue.Tag = "IMAGEGROUP" Or e.NewValue.Tag = "CHARTGROUP" Then
                B_Sel.IsEnabled = True
                C_Orientation.IsEnabled = True
            End If
            ' Dropping the earlier source makes B_Add reject the new type until a source is picked
            ' for it.
            T_State.Tag = Nothing
            T_State.Text = ""

        End If
    End Sub

    ''' <summary>
    ''' Reads the picker panel. When S_ImageGroup.Tag is 1, the choice is for a new tile and is only
    ''' stored in T_State for B_Add. Otherwise the choice belongs to the row GX selected, and it is
    ''' written to the database at once.
    ''' </summary>
    Private Sub B_IGOK_Click(sender As Object, e As RoutedEventArgs) Handles B_IGOK.Click
        Dim st As String = ""
        ' The tag is compared through late binding: B_Sel sets it to 1 and GX sets it to 2.
        If S_ImageGroup.Tag = 1 Then
            If C_PLUGINTYPE.SelectedItem.Tag = "IMAGEGROUP" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    ' The cast holds because B_Sel filled the list with checkboxes for this type;
                    ' a different control type here would throw.
                    Dim ck As CheckBox = L_Image.Items(i - 1)
                    If ck.IsChecked = True Then
                        ' Checked tags are joined with a trailing comma, which Left removes below:
                        ' IDs a and b give "a,b," and then "a,b". An empty result means nothing
                        ' was checked.
                        st = st + ck.Tag + ","
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME094"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    T_State.Text = Application.Current.Resources("C_HOME085")
                    T_State.Tag = Left(st, st.Length - 1)
                    S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                End If
            ElseIf C_PLUGINTYPE.SelectedItem.Tag = "CHART" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim rb As RadioButton = L_Image.Items(i - 1)
                    If rb.IsChecked = True Then
                        ' With the shared radio group at most one button is checked, so st ends up
                        ' holding that one RID.
                        st = rb.Tag
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME095"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    T_State.Text = Application.Current.Resources("C_HOME096")
                    T_State.Tag = st
                    S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                End If
            ElseIf C_PLUGINTYPE.SelectedItem.Tag = "CHARTGROUP" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim ck As CheckBox = L_Image.Items(i - 1)
                    If ck.IsChecked = True Then
                        st = st + ck.Tag + ","
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME095"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    T_State.Text = Application.Current.Resources("C_HOME096")
                    T_State.Tag = Left(st, st.Length - 1)
                    S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                End If
            ElseIf C_PLUGINTYPE.SelectedItem.Tag = "DATA" Or C_PLUGINTYPE.SelectedItem.Tag = "EXCEL" Then


                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim rb As RadioButton = L_Image.Items(i - 1)
                    If rb.IsChecked = True Then
                        st = rb.Tag
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME097"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    T_State.Text = Application.Current.Resources("C_HOME098")
                    T_State.Tag = st
                    S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                End If

            End If
        Else

            ' In edit mode the selected GridCJ row decides the branch, and each branch runs a
            ' single NonQuery update keyed by the row ID.
            If GridCJ.SelectedItem.Item("PLUGINTYPE") = "IMAGEGROUP" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim ck As CheckBox = L_Image.Items(i - 1)
                    If ck.IsChecked = True Then
                        st = st + ck.Tag + ","
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME094"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_PLUGIN SET IID=@IID WHERE ID=@ID"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    ' The IID list is trimmed of its trailing comma exactly as in the new-tile
                    ' path.
                    CmdB.Parameters.AddWithValue("@IID", Left(st, st.Length - 1))
                    CmdB.Parameters.AddWithValue("@ID", GridCJ.SelectedItem.Item("ID"))
                    Dim dbcer As DbCommandExecuteResult = CmdB.Execute
                    If dbcer.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME099"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                        ' Writing the new IID into the bound row lets GX pre-check the right boxes
                        ' next time without reloading the grid.
                        GridCJ.SelectedItem.Item("IID") = Left(st, st.Length - 1)
                        S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                    Else
                        C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    End If
                End If
            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "CHART" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim rb As RadioButton = L_Image.Items(i - 1)
                    If rb.IsChecked = True Then
                        st = rb.Tag
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME095"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_PLUGIN SET RID=@RID WHERE ID=@ID"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    CmdB.Parameters.AddWithValue("@RID", st)
                    CmdB.Parameters.AddWithValue("@ID", GridCJ.SelectedItem.Item("ID"))
                    Dim dbcer As DbCommandExecuteResult = CmdB.Execute
                    If dbcer.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME099"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                        ' Keeping RID in the row matters because B_Ok writes RID from the grid
                        ' rows; without this, a later save would restore the old template.
                        GridCJ.SelectedItem.Item("RID") = st
                        S_ImageGroup.Visibility = Windows.Visibility.Collapsed

                    Else
                        C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)

                    End If
                End If
            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "CHARTGROUP" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim ck As CheckBox = L_Image.Items(i - 1)
                    If ck.IsChecked = True Then
                        st = st + ck.Tag + ","
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME095"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_PLUGIN SET IID=@IID WHERE ID=@ID"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    CmdB.Parameters.AddWithValue("@IID", Left(st, st.Length - 1))
                    CmdB.Parameters.AddWithValue("@ID", GridCJ.SelectedItem.Item("ID"))
                    Dim dbcer As DbCommandExecuteResult = CmdB.Execute
                    If dbcer.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME099"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                        ' The row copy of IID is updated for the same reason as for image groups:
                        ' GX reads it to pre-check the template boxes.
                        GridCJ.SelectedItem.Item("IID") = Left(st, st.Length - 1)
                        S_ImageGroup.Visibility = Windows.Visibility.Collapsed
                    Else
                        C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)

                    End If
                End If
            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "DATA" Or GridCJ.SelectedItem.Item("PLUGINTYPE") = "EXCEL" Then
                Dim C As Integer = L_Image.Items.Count
                For i As Integer = 1 To C
                    Dim rb As RadioButton = L_Image.Items(i - 1)
                    If rb.IsChecked = True Then
                        st = rb.Tag
                    End If
                Next
                If st = "" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME100"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_PLUGIN SET RID=@RID WHERE ID=@ID"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    CmdB.Parameters.AddWithValue("@RID", st)
                    CmdB.Parameters.AddWithValue("@ID", GridCJ.SelectedItem.Item("ID"))
                    Dim dbcer As DbCommandExecuteResult = CmdB.Execute
                    If dbcer.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME099"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                        ' The same row update covers both DATA and EXCEL, because each keeps its
                        ' template in RID.
                        GridCJ.SelectedItem.Item("RID") = st
                        S_ImageGroup.Visibility = Windows.Visibility.Collapsed

                    Else
                        C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the picker without changing T_State or the database.
    ''' </summary>
    Private Sub B_IGGB_Click(sender As Object, e As RoutedEventArgs) Handles B_IGGB.Click
        S_ImageGroup.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Has no Handles clause and expects sender to sit directly inside a GridCJ cell, so that
    ''' sender.Parent is the DataGridCellPresenter. It selects that row and either replaces the
    ''' tile's image at once or opens the picker in edit mode 2.
    ''' </summary>
    Private Sub GX(sender As Object, e As RoutedEventArgs)
        Dim Cp As DataGridCellPresenter = sender.Parent
        If Not Cp Is Nothing Then

            ' The clicked row is selected first, because both this method and B_IGOK work from
            ' GridCJ.SelectedItem.
            GridCJ.SelectedIndex = Cp.Row.Index
            ' For IMAGE, the new file's bytes replace IMAGEDATA of the SYS_IMAGE row whose PID
            ' equals the plugin ID; no picker is shown and GridCJ is not reloaded.
            If GridCJ.SelectedItem.Item("PLUGINTYPE") = "IMAGE" Then
                Dim openFileDialog As New OpenFileDialog
                openFileDialog.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
                openFileDialog.Multiselect = False
                Try
                    If openFileDialog.ShowDialog() = True Then
                        Dim bi As BitmapImage = New BitmapImage
                        Dim imageData As Byte() = StreamToBytes(openFileDialog.OpenFile)
                        Dim s As String = GridCJ.SelectedItem("ID").ToString
                        ClearCmdB()
                        CmdB.CommandText = "UPDATE SYS_IMAGE SET IMAGEDATA=@IMAGEDATA WHERE PID=@PID"
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.NonQuery
                        CmdB.Parameters.Clear()
                        CmdB.Parameters.AddWithValue("@IMAGEDATA", imageData)
                        CmdB.Parameters.AddWithValue("@PID", s)
                        Dim dbcer As DbCommandExecuteResult = CmdB.Execute
                        If dbcer.ErrMsg = "" Then
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME101"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)

                        Else
                            C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)

                        End If


                    End If
                Catch ex As Exception
                    C1MessageBox.Show(ex.Message, "提示！", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End Try
            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "IMAGEGROUP" Then

                S_ImageGroup.Visibility = Windows.Visibility.Visible
                S_ImageGroup.Tag = 2
                L_Image.Items.Clear()
                Dim C As Integer = GridCJ.Rows.Count
                For i = 1 To C
                    If GridCJ.Rows(i - 1).DataItem("PLUGINTYPE") = "IMAGE" Then
                        Dim cb As New CheckBox
                        ' Pre-checking is a substring search of the image ID within the stored
                        ' comma list: with IID "a,b", InStr finds a at position 1, which is
                        ' greater than 0, so its box is checked.
                        If InStr(GridCJ.SelectedItem.Item("IID"), GridCJ.Rows(i - 1).DataItem("ID")) > 0 Then
                            cb.IsChecked = True
                        End If
                        cb.Content = GridCJ.Rows(i - 1).DataItem("SEQ")
                        cb.Tag = GridCJ.Rows(i - 1).DataItem("ID")
                        L_Image.Items.Add(cb)

                    End If
                Next

            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "CHART" Then
                S_ImageGroup.Visibility = Windows.Visibility.Visible
                S_ImageGroup.Tag = 2
                L_Image.Items.Clear()
                ClearCmdB()
                CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                If dbcer.ErrMsg = "" Then
                    Dim C As Integer = dbcer.ReaderResult.Rows.Count
                    For i = 1 To C
                        Dim rb As New RadioButton
                        InStr(GridCJ.SelectedItem.Item("RID"), dbcer.ReaderResult.Rows(i - 1).Item("RID"))
                        rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                        rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")

                        rb.GroupName = "A"
                        L_Image.Items.Add(rb)
                    Next
                Else
                    C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                dbcer.ReaderResult = Nothing
                GC.Collect()

            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "CHARTGROUP" Then
                S_ImageGroup.Visibility = Windows.Visibility.Visible
                S_ImageGroup.Tag = 2
                L_Image.Items.Clear()
                ClearCmdB()
                CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                If dbcer.ErrMsg = "" Then
                    Dim C As Integer = dbcer.ReaderResult.Rows.Count
                    For i = 1 To C
                        Dim cb As New CheckBox
                        ' Template RIDs found in the stored IID list start checked, by the same
                        ' substring test used for image groups.
                        If InStr(GridCJ.SelectedItem.Item("IID"), dbcer.ReaderResult.Rows(i - 1).Item("RID")) > 0 Then
                            cb.IsChecked = True
                        End If
                        cb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                        cb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                        L_Image.Items.Add(cb)
                    Next
                Else
                    C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                dbcer.ReaderResult = Nothing
                GC.Collect()

            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "VIDEO" Then
                ' VIDEO opens no picker in edit mode either.
                Dim msg As String = Application.Current.Resources("C_HOME086")

            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "DATA" Then
                S_ImageGroup.Visibility = Windows.Visibility.Visible
                S_ImageGroup.Tag = 2
                L_Image.Items.Clear()
                ClearCmdB()
                ' DATA edits offer the same ISDATA-filtered template list as for new tiles.
                CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE ISENABLE='1' AND ISDATA='1' ORDER BY TEMPLATENUMBER"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                If dbcer.ErrMsg = "" Then
                    Dim C As Integer = dbcer.ReaderResult.Rows.Count
                    For i = 1 To C
                        Dim rb As New RadioButton
                        InStr(GridCJ.SelectedItem.Item("RID"), dbcer.ReaderResult.Rows(i - 1).Item("RID"))
                        rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                        rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                        rb.GroupName = "A"
                        L_Image.Items.Add(rb)
                    Next
                Else
                    C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                dbcer.ReaderResult = Nothing
                GC.Collect()

            ElseIf GridCJ.SelectedItem.Item("PLUGINTYPE") = "EXCEL" Then
                S_ImageGroup.Visibility = Windows.Visibility.Visible
                S_ImageGroup.Tag = 2
                L_Image.Items.Clear()
                ClearCmdB()
                ' EXCEL edits list SYS_TEMPLATE entries; B_IGOK then writes the chosen RID for
                ' this row.
                CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE WHERE ISENABLE='1' ORDER BY TEMPLATENUMBER"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim dbcer As DbCommandExecuteResult = CmdB.Execute()
                If dbcer.ErrMsg = "" Then
                    Dim C As Integer = dbcer.ReaderResult.Rows.Count
                    For i = 1 To C
                        Dim rb As New RadioButton
                        InStr(GridCJ.SelectedItem.Item("RID"), dbcer.ReaderResult.Rows(i - 1).Item("RID"))
                        rb.Content = dbcer.ReaderResult.Rows(i - 1).Item("TEMPLATENAME")
                        rb.Tag = dbcer.ReaderResult.Rows(i - 1).Item("RID")
                        rb.GroupName = "A"
                        L_Image.Items.Add(rb)
                    Next
                Else
                    C1.WPF.C1MessageBox.Show(dbcer.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                dbcer.ReaderResult = Nothing
                GC.Collect()
            End If

        End If
    End Sub
End Class
