' Manages a picture library stored as rows of SYS_IMAGE: it lists the names, adds a picked PNG or
' JPG file, deletes the selected entry, and places a double-clicked picture on the workbook in EW.
' Each database action fills CmdB after ClearCmdB, runs it and checks ErrMsg, and an empty ErrMsg
' counts as success. A successful add or delete calls LoadImage again, so the list always mirrors
' the table. The list item's Tag carries the row's PID, which links a visible name back to its row
' for the later select and delete.
Imports System.Windows
Imports System.Data.Wpf.Sqlite

Public Class ChildImage

    Public w As C1.WPF.C1Window
    ''' <summary>
    ''' The designer's workbook: a picture chosen from the list is placed on its active sheet.
    ''' </summary>
    Public EW As SpreadsheetGear.IWorkbook

    Private Sub ChildImage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler makes the first load the only one, since WPF can raise Loaded
        ' again when the control re-enters the visual tree.
        RemoveHandler Loaded, AddressOf ChildImage_Loaded

        LoadImage()
    End Sub

    Private Sub LoadImage()
        ClearCmdB()
        CmdB.CommandText = "SELECT PID,IMAGENAME FROM SYS_IMAGE WHERE IMAGEDATA IS NULL ORDER BY IMAGENAME"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim Result1 As DbCommandExecuteResult = CmdB.Execute
        If Result1.ErrMsg = "" Then
            ImageList.Items.Clear()
            ' Rows are zero-based, hence i - 1. An empty result leaves the list cleared and empty.
            For i As Integer = 1 To Result1.ReaderResult.Rows.Count
                Dim item1 As New C1.WPF.C1ListBoxItem
                item1.Content = Result1.ReaderResult.Rows(i - 1).Item("IMAGENAME")
                ' The PID kept in Tag is the key for the double-click lookup and the delete.
                item1.Tag = Result1.ReaderResult.Rows(i - 1).Item("PID")
                ImageList.Items.Add(item1)
            Next
            ' The references are dropped before GC.Collect so the result table can be reclaimed.
            Result1.ReaderResult = Nothing
            Result1 = Nothing
            GC.Collect()
        Else
            C1.WPF.C1MessageBox.Show(Result1.ErrMsg, MsgT3 & "E4059", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Adds the picture the user picks to the library under its file name. The list shows the
    ''' rows without IMAGEDATA (that column holds the home tiles' pictures), so the picture goes
    ''' into FILES.
    ''' </summary>
    Private Sub B_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Add.Click
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog
        openFileDialog.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
        openFileDialog.Multiselect = False
        Try
            If openFileDialog.ShowDialog() = True Then
                ' The whole file is read into memory before the insert. A read or insert exception
                ' goes to the Catch below.
                Dim imageData As Byte() = StreamToBytes(openFileDialog.OpenFile)
                ClearCmdB()
                CmdB.CommandText = "INSERT INTO SYS_IMAGE(PID,IMAGENAME,FILES) VALUES(@PID,@IMAGENAME,@FILES)"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.NonQuery
                CmdB.Parameters.Clear()
                ' Each add gets a fresh GUID, so adding the same file twice yields two rows with
                ' the same name.
                CmdB.Parameters.AddWithValue("@PID", Guid.NewGuid.ToString)
                ' Only the base name is stored, e.g. "logo.png" becomes "logo".
                CmdB.Parameters.AddWithValue("@IMAGENAME", System.IO.Path.GetFileNameWithoutExtension(openFileDialog.FileName))
                CmdB.Parameters.AddWithValue("@FILES", imageData)
                Dim Result1 As DbCommandExecuteResult = CmdB.Execute
                If Result1.ErrMsg = "" Then
                    ' Reloading shows the new name in its sorted place.
                    LoadImage()
                Else
                    C1.WPF.C1MessageBox.Show(Result1.ErrMsg, MsgT3 & "E4060", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A double-clicked picture is placed at the selected cell of the active sheet, in its own
    ''' size (pixels at 96 per inch, as points), and the library closes.
    ''' </summary>
    Private Sub ImageList_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImageList.MouseDoubleClick
        If ImageList.SelectedItem Is Nothing OrElse EW Is Nothing Then Exit Sub
        ClearCmdB()
        CmdB.CommandText = "SELECT FILES FROM SYS_IMAGE WHERE PID=@PID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.Clear()
        CmdB.Parameters.AddWithValue("@PID", ImageList.SelectedItem.Tag.ToString)
        Dim Result1 As DbCommandExecuteResult = CmdB.Execute
        If Result1.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(Result1.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        End If
        ' A missing row, or a FILES value that is not a byte array, such as DBNull, ends the
        ' method silently.
        If Result1.ReaderResult.Rows.Count = 0 OrElse Not TypeOf Result1.ReaderResult.Rows(0)("FILES") Is Byte() Then Exit Sub
        Dim Bytes() As Byte = Result1.ReaderResult.Rows(0)("FILES")
        Try
            ' Only the first frame is decoded, to learn the pixel size. OnLoad reads all data at
            ' once, so the stream need not stay open, and bad image data throws into the Catch.
            Dim Frame As System.Windows.Media.Imaging.BitmapFrame = System.Windows.Media.Imaging.BitmapDecoder.Create(New System.IO.MemoryStream(Bytes), System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad).Frames(0)
            ' The workbook set lock is held while the active sheet and selection are read and the
            ' shape is added.
            EW.WorkbookSet.GetLock()
            Dim WS As SpreadsheetGear.IWorksheet = EW.ActiveWorksheet
            Dim R As SpreadsheetGear.IRange = WS.WindowInfo.RangeSelection
            ' The picture's top-left corner goes to the selected cell's top-left corner. At 0.75,
            ' a 200×100 pixel image becomes 150×75 points.
            WS.Shapes.AddPicture(Bytes, WS.WindowInfo.ColumnToPoints(R.Column), WS.WindowInfo.RowToPoints(R.Row), Frame.PixelWidth * 0.75, Frame.PixelHeight * 0.75)
            EW.WorkbookSet.ReleaseLock()
            w.Close()
        Catch ex As Exception
            ' HasLock is checked because the exception may come from decoding, before the lock was
            ' taken.
            If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_Del.Click
        If ImageList.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show("没有选择需要删除的图片名称！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If

        ClearCmdB()
        ' Single quotes in the PID are doubled before it is embedded in the literal.
        CmdB.CommandText = "DELETE FROM SYS_IMAGE WHERE PID='" & ImageList.SelectedItem.Tag.ToString.Replace("'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim Result1 As DbCommandExecuteResult = CmdB.Execute
        If Result1.ErrMsg = "" Then
            ' Reloading removes the deleted name from the list.
            LoadImage()
        Else
            C1.WPF.C1MessageBox.Show(Result1.ErrMsg, MsgT3 & "E4061", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub
End Class
