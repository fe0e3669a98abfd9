' Shows one window for writing, editing or reading a bulletin, or for reading a news page, with
' the mode taken from T and the record from ID; the opener must set both, along with W, before the
' control loads. The Loaded handler shapes the controls for that mode and fills them: from
' SYS_VIEW_BULLETIN for an existing bulletin, from the database's current date for a new one, or
' from a downloaded HTML page when T is 4 or more. OKButton then either writes SYS_BULLETIN or
' adds the news ID to SYS_NEWS, and once its checks pass it closes W whatever the result. All
' database work goes through the shared command CmdB, which each step resets before filling in its
' text and parameters. The remaining handlers apply rich-text formatting to the current selection
' in T_Content.
Imports System.Windows
Imports System.Windows.Media
Imports System.Data.Wpf.Sqlite
Imports C1.WPF

Public Class ChildPublish
    ''' <summary>
    ''' Host window: the Loaded handler activates it, OKButton and CancelButton close it, and its
    ''' current size is saved with a bulletin, so it must be set before the control loads.
    ''' </summary>
    Public W As C1.WPF.C1Window
    'T=1 新建广播 T=2编辑广播 T=3查看广播  T=4公告
    Public T As Integer
    ''' <summary>
    ''' Key of the bulletin to load, update and mark as read, or the page name and SYS_NEWS key when
    ''' T is 4 or more; a new bulletin (T=1) ignores it and gets a fresh GUID instead.
    ''' </summary>
    Public ID As String

    ''' <summary>
    ''' Sets up the window for the mode in T. Below 4 it is the bulletin form, editable unless T is
    ''' 3. From 4 up it is a read-only news viewer whose body arrives later through an asynchronous
    ''' download.
    ''' </summary>
    Private Sub ChildPublish_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Unhooking makes the setup run only on the first load, so a later Loaded (for example
        ' after the control is re-parented) does not repeat the read record or the queries.
        RemoveHandler Me.Loaded, AddressOf ChildPublish_Loaded
        W.IsActive = True
        If T < 4 Then
            If T <> 3 Then
                OKButton.Visibility = Visibility.Visible
                B_Warrant.Visibility = Visibility.Visible
                T_Warrant.Visibility = Visibility.Visible
                L_Warrant.Visibility = Visibility.Visible
                ISCONTENT.Visibility = Visibility.Visible
                ' With VerID 3 the toolbar B_Tool is shown and the content box moves down to top
                ' 105 to leave room for it.
                If VerID = 3 Then
                    B_Tool.Visibility = Visibility.Visible
                    T_Content.Margin = New Thickness(79, 105, 11, 50)
                End If
            Else

                ' Read-only view: the content box fills the width with a 2-pixel edge and every
                ' field is locked; the margin may be changed again below once the record's
                ' ISCONTENT is known.
                T_Content.Margin = New Thickness(2, 0, 2, 50)
                T_Title.IsReadOnly = True
                T_CDate.IsEnabled = False
                T_EDate.IsEnabled = False
                T_Content.IsReadOnly = True
                T_Content.HideCaret = True
                T_Content.HideSelection = True


                '记录已读
                ClearCmdB()
                CmdB.Parameters.Clear()
                ' WHERE NOT EXISTS makes the read record idempotent: opening the same bulletin
                ' twice as the same UUID leaves one row, holding the time of the first read.
                CmdB.CommandText = "INSERT INTO SYS_BULLETIN_READ(BID,UUID,USERNAME,READTIME) SELECT @BID,@UUID,@USERNAME," & GetDateTimeFormat() & " WHERE NOT EXISTS (SELECT 1 FROM SYS_BULLETIN_READ WHERE BID=@BID AND UUID=@UUID) "
                CmdB.Parameters.AddWithValue("@BID", ID)
                CmdB.Parameters.AddWithValue("@UUID", UUID)
                CmdB.Parameters.AddWithValue("@USERNAME", UserName)
                CmdB.ExecuteType = DbExecuteType.NonQuery
                CmdB.CommandType = DbCommandType.Text
                CmdB.Execute()

            End If

            If T = 1 Then
                ClearCmdB()

                ' New bulletin: the start date defaults to SQLite's today (UTC) and the end date
                ' to seven days later, both as yyyy-MM-dd text; Rows(0) needs T_0 to hold at least
                ' one row.
                CmdB.CommandText = "SELECT date('now') As S,date('now','start of day','7 day') As E From T_0"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim DR As DbCommandExecuteResult = CmdB.Execute
                If DR.ErrMsg = "" Then
                    T_UserName.Text = UserName
                    T_CDate.Text = DR.ReaderResult.Rows(0)("S")
                    T_EDate.Text = DR.ReaderResult.Rows(0)("E")
                    ' The current user's UUID is the default audience in T_Warrant, which
                    ' B_Warrant can replace.
                    T_Warrant.Text = UUID
                End If

            Else
                ClearCmdB()
                CmdB.Parameters.Clear()
                ' Edit and view both load the stored bulletin; Rows(0) below needs a row with this
                ' ID to exist.
                CmdB.CommandText = "SELECT * FROM SYS_VIEW_BULLETIN WHERE ID=@ID"
                CmdB.Parameters.AddWithValue("@ID", ID)
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim DR As DbCommandExecuteResult = CmdB.Execute
                If DR.ErrMsg = "" Then
                    T_UserName.Text = DR.ReaderResult.Rows(0)("USERNAME").ToString
                    T_CDate.SelectedDate = CDate(DR.ReaderResult.Rows(0)("CDATE"))
                    T_Title.Text = DR.ReaderResult.Rows(0)("TITLE").ToString
                    T_Content.Html = DR.ReaderResult.Rows(0)("CONTENT").ToString
                    T_EDate.SelectedDate = CDate(DR.ReaderResult.Rows(0)("EDATE"))
                    T_Warrant.Text = DR.ReaderResult.Rows(0)("VIEWUSER").ToString
                    ' ISCONTENT decides the layout. When it is unchecked, the content box is inset
                    ' 79 pixels from the left and sits below the header fields at top 73, or at
                    ' top 105 when editing with VerID 3 so the toolbar still fits. When it is
                    ' checked, the margin set earlier is kept.
                    ISCONTENT.IsChecked = CBool(DR.ReaderResult.Rows(0)("ISCONTENT"))
                    If Not ISCONTENT.IsChecked Then
                        If T = 3 Then
                            T_Content.Margin = New Thickness(79, 73, 11, 50)
                        Else
                            If VerID = 3 Then
                                T_Content.Margin = New Thickness(79, 105, 11, 50)
                            Else
                                T_Content.Margin = New Thickness(79, 73, 11, 50)
                            End If

                        End If

                    End If
                Else
                    C1MessageBox.Show(DR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If

                ' Drops the reader result and forces a collection so the loaded table is released
                ' at once.
                DR.ReaderResult = Nothing
                DR = Nothing
                GC.Collect()


            End If
        Else
            ' News mode uses the same read-only layout as viewing a bulletin.
            T_Content.Margin = New Thickness(2, 0, 2, 50)
            T_Title.IsReadOnly = True
            T_CDate.IsEnabled = False
            T_EDate.IsEnabled = False
            T_Content.IsReadOnly = True
            T_Content.HideCaret = True
            T_Content.HideSelection = True
            Try
                Dim WC As New System.Net.WebClient
                ' ID becomes part of the URL path. If the Uri cannot be built, the exception is
                ' caught below and the window stays open with an empty body. The page is <ID>.html
                ' beside the news list that the setting NewsUrl in Config.txt names (GetNews reads
                ' it), or under this machine's address without it.
                Dim URL As String = "http://localhost:9373/news/xm/" & ID & ".html"
                ' Config.txt must be valid JSON when present; a parse error jumps to the empty
                ' Catch before any download starts, so the default URL is never tried.
                If IO.File.Exists("Config.txt") Then
                    Dim J As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText("Config.txt"))
                    If J("NewsUrl") IsNot Nothing AndAlso CStr(J("NewsUrl")) <> "" Then URL = New Uri(New Uri(CStr(J("NewsUrl"))), ID & ".html").ToString
                End If
                ' UTF-8 is the encoding WebClient uses to turn the downloaded bytes into the page
                ' text.
                WC.Encoding = System.Text.Encoding.UTF8
                ' WebClient raises this handler through the context that started the download,
                ' which here is the UI thread, so it can touch the controls directly. On success
                ' it shows the page and reveals OKButton, relabelled 不再显示 ("do not show again");
                ' on any failure it reports the error and closes the window.
                AddHandler WC.DownloadStringCompleted, New System.Net.DownloadStringCompletedEventHandler(Sub(s, e1)
                                                                                                                If e1.Error Is Nothing Then

                                                                                                                    Me.T_Content.Html = e1.Result
                                                                                                                    Me.OKButton.Content = "不再显示"
                                                                                                                    OKButton.Visibility = Visibility.Visible

                                                                                                                Else

                                                                                                                    C1MessageBox.Show(e1.Error.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                                                                                                    W.Close()
                                                                                                                End If
                                                                                                            End Sub)
                ' Returns at once; the body stays empty until the handler above fills it.
                WC.DownloadStringAsync(New Uri(URL, System.UriKind.Absolute))
            Catch ex As Exception

            End Try

        End If

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Validates and saves the bulletin when T is below 4, or records the news ID when T is 4 or
    ''' more, then closes the window. A failed check returns early and keeps the window open, while
    ''' a database error is shown and the window still closes.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        If T < 4 Then
            ' Checks run in the order title, content, end date, and only the first failure is
            ' reported, each with its own resource message.
            If T_Title.Text = "" Then
                C1MessageBox.Show(Application.Current.Resources("C_Bulletin038"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The plain Text is tested here, not the Html that is saved below.
            If T_Content.Text = "" Then
                C1MessageBox.Show(Application.Current.Resources("C_Bulletin039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            If T_EDate.Text = "" Then
                C1MessageBox.Show(Application.Current.Resources("C_Bulletin040"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If



            ClearCmdB()
            CmdB.Parameters.Clear()
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            ' A new bulletin gets a fresh GUID as its key, while an edit reuses ID, so the shared
            ' parameter list below serves both statements.
            If T = 1 Then
                CmdB.CommandText = "INSERT INTO SYS_BULLETIN(ID,CUID,CDID,CDATE,EDATE,TITLE,CONTENT,VIEWUSER,WINWIDTH,WINHEIGHT,ISCONTENT) VALUES(@ID,@CUID,@CDID,@CDATE,@EDATE,@TITLE,@CONTENT,@VIEWUSER,@WINWIDTH,@WINHEIGHT,@ISCONTENT)"
                CmdB.Parameters.AddWithValue("@ID", Guid.NewGuid.ToString)
            End If
            If T = 2 Then
                CmdB.CommandText = "UPDATE SYS_BULLETIN SET CDATE=@CDATE,EDATE=@EDATE,TITLE=@TITLE,CONTENT=@CONTENT,VIEWUSER=@VIEWUSER,WINWIDTH=@WINWIDTH,WINHEIGHT=@WINHEIGHT,ISCONTENT=@ISCONTENT WHERE ID=@ID"
                CmdB.Parameters.AddWithValue("@ID", ID)
            End If
            ' The creator fields are filled from the current user on every save, though only the
            ' INSERT names them.
            CmdB.Parameters.AddWithValue("@CUID", UUID)
            CmdB.Parameters.AddWithValue("@CDID", UserDeptID)
            ' Both dates are saved as yyyy-MM-dd, the text the queries compare.
            CmdB.Parameters.AddWithValue("@CDATE", Format(T_CDate.SelectedDate, "yyyy-MM-dd"))
            CmdB.Parameters.AddWithValue("@EDATE", Format(T_EDate.SelectedDate, "yyyy-MM-dd"))
            CmdB.Parameters.AddWithValue("@TITLE", T_Title.Text)
            CmdB.Parameters.AddWithValue("@CONTENT", T_Content.Html)
            CmdB.Parameters.AddWithValue("@VIEWUSER", T_Warrant.Text)
            ' The window's current size is stored with the bulletin, so resizing the editor before
            ' saving changes the stored size.
            CmdB.Parameters.AddWithValue("@WINWIDTH", W.Width)
            CmdB.Parameters.AddWithValue("@WINHEIGHT", W.Height)
            ' IsChecked is a nullable Boolean and is passed as it stands.
            CmdB.Parameters.AddWithValue("@ISCONTENT", ISCONTENT.IsChecked)

            Dim DR As DbCommandExecuteResult = CmdB.Execute
            If DR.ErrMsg <> "" Then
                C1MessageBox.Show(DR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Else
            ClearCmdB()
            CmdB.Parameters.Clear()
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            ' In news mode, OKButton is the "do not show again" button, and it works by adding
            ' this ID to SYS_NEWS.
            CmdB.CommandText = "INSERT INTO SYS_NEWS(ID) VALUES(@ID)"
            CmdB.Parameters.AddWithValue("@ID", ID)
            Dim DR As DbCommandExecuteResult = CmdB.Execute
            If DR.ErrMsg <> "" Then
                C1MessageBox.Show(DR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If


        End If

        W.Close()

    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    ''' <summary>
    ''' Opens ChildDeptUser as a modal dialog and hands it the T_Warrant box itself, so the audience
    ''' it picks is written straight back into this form; the local W here is the dialog's window,
    ''' not the field.
    ''' </summary>
    Private Sub B_Warrant_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Warrant.Click
        Dim W As New C1.WPF.C1Window
        Dim CP As New ChildDeptUser
        W.Style = Application.Current.Resources("C1WindowStyle")
        W.Header = CStr(Application.Current.Resources("S_About"))
        CP.W = W
        CP.T_Warrant = Me.T_Warrant
        W.Content = CP
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    Private Sub B_Bold_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Bold.Click
        ' Toggles weight: Normal becomes Bold, and any other value, Bold included, becomes Normal.
        If T_Content.Selection.FontWeight = FontWeights.Normal Then
            T_Content.Selection.FontWeight = FontWeights.Bold
        Else
            T_Content.Selection.FontWeight = FontWeights.Normal
        End If
    End Sub

    Private Sub B_Italic_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Italic.Click
        ' Same toggle for style: Normal becomes Italic, and anything else becomes Normal.
        If T_Content.Selection.FontStyle = FontStyles.Normal Then
            T_Content.Selection.FontStyle = FontStyles.Italic
        Else
            T_Content.Selection.FontStyle = FontStyles.Normal
        End If
    End Sub

    Private Sub B_Uline_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Uline.Click
        ' With no decorations, the selection gets a single underline decoration whose offset is
        ' measured in percent; if it has any decorations, all of them are removed.
        If T_Content.Selection.TextDecorations Is Nothing Then
            Dim U As New C1.WPF.RichTextBox.Documents.C1TextDecorationCollection
            U.Add(New C1.WPF.RichTextBox.Documents.C1TextDecoration() With {.LocationOffsetUnit = C1.WPF.RichTextBox.Documents.C1TextDecorationUnit.Percent})
            T_Content.Selection.TextDecorations = U
        Else
            T_Content.Selection.TextDecorations = Nothing
        End If
    End Sub

    Private Sub B_FontColorList_SelectedColorChanged(ByVal sender As Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles B_FontColorList.SelectedColorChanged
        Dim S As System.Windows.Media.Color = e.NewValue
        ' The picked colour, alpha included, becomes a new solid brush for the selected text.
        T_Content.Selection.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(S.A, S.R, S.G, S.B))
    End Sub

    Private Sub B_FontColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_FontColor.Click
        ' Removes any text colour set on the selection, such as one picked from B_FontColorList.
        T_Content.Selection.Foreground = Nothing
    End Sub

    Private Sub B_BackColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_BackColor.Click
        ' Removes any highlight set on the selection, such as one picked from B_BackColorList.
        T_Content.Selection.InlineBackground = Nothing
    End Sub

    Private Sub B_BackColorList_SelectedColorChanged(ByVal sender As Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles B_BackColorList.SelectedColorChanged
        Dim S As System.Windows.Media.Color = e.NewValue
        ' The highlight colour is applied the same way as the text colour, but through
        ' InlineBackground.
        T_Content.Selection.InlineBackground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(S.A, S.R, S.G, S.B))
    End Sub

    Private Sub B_Left_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Left.Click
        ' Alignment is set on the selection; the three alignment buttons differ only in the value
        ' they set.
        T_Content.Selection.TextAlignment = C1.WPF.RichTextBox.Documents.C1TextAlignment.Left

    End Sub

    Private Sub B_Center_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Center.Click
        T_Content.Selection.TextAlignment = C1.WPF.RichTextBox.Documents.C1TextAlignment.Center
    End Sub

    Private Sub B_Right_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Right.Click
        T_Content.Selection.TextAlignment = C1.WPF.RichTextBox.Documents.C1TextAlignment.Right

    End Sub

    Private Sub C_Font_SelectedItemChanged(ByVal sender As Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles C_Font.SelectedItemChanged

    End Sub

    Private Sub T_FontSize_ValueChanged(ByVal sender As Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_FontSize.ValueChanged

    End Sub

    Private Sub T_Content_RequestNavigate(ByVal sender As Object, ByVal e As C1.WPF.RichTextBox.RequestNavigateEventArgs) Handles T_Content.RequestNavigate

    End Sub

    Private Sub T_Content_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles T_Content.SelectionChanged

    End Sub

    Private Sub B_Image_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Image.Click
        Dim S As String = Application.Current.Resources("C_Bulletin041")

    End Sub

    Private Sub B_LocalImage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_LocalImage.Click

    End Sub

    Private Sub B_Fiels_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Fiels.Click

    End Sub
End Class
