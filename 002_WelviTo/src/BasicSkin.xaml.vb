' Lets the user recolor seven application-wide brush resources, either with seven color pickers or
' with one of seven preset swatches, preview the result live, and store it. On load the current
' colors are captured as text, and the host window's Closed handler writes that capture back, so
' closing without saving undoes any preview. Preview changes the shared SolidColorBrush resources
' in place, so every element that uses them repaints at once. SaveSkin re-captures the live
' colors, joins them into one string and writes it to either the current user's row or a shared
' basis row, depending on its argument.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Data
Imports System.Windows.Media
Imports C1.WPF


''' <summary>
''' Code-behind for the skin editor control. It only works once W has been set by whoever hosts it.
''' </summary>
Public Class BasicSkin
    ''' <summary>
    ''' Host window. It must be assigned before Loaded fires, because Loaded subscribes to its
    ''' Closed event and Apply closes it.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Captured colors as "A,R,G,B" decimal byte strings, always in this order: Background1,
    ''' Background2, Background3, Foreground1, Foreground2, Toolsround1, Toolsround2. WindowClose
    ''' restores from them, and SaveSkin refreshes them.
    ''' </summary>
    Dim Y01, Y02, Y03, Y04, Y05, Y06, Y07 As String
    ''' <summary>
    ''' Selected source for Preview: 0 means the seven pickers, and 1 to 7 means the preset swatch
    ''' R1 to R7. Clicking a swatch sets it, and any picker change resets it to 0.
    ''' </summary>
    Dim RS As Integer = 0

    ''' <summary>
    ''' Subscribes to the host's Closed event and captures the resource colors as they were before
    ''' any edit. WindowClose relies on this capture to revert.
    ''' </summary>
    Private Sub BasicSkin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler W.Closed, AddressOf WindowClose
        ' Loaded can fire more than once in WPF. The capture is taken only the first time, so a
        ' later load cannot overwrite the originals with previewed colors.
        If Y01 Is Nothing Then
            Dim SBackground1 As SolidColorBrush = CType(Application.Current.Resources("Background1"), SolidColorBrush)
            ' For example, an opaque brush with R=60, G=61 and B=62 gives "255,60,61,62".
            ' WindowClose splits on "," and reads the parts in the same A, R, G, B order.
            Y01 = SBackground1.Color.A.ToString & "," & SBackground1.Color.R.ToString & "," & SBackground1.Color.G.ToString & "," & SBackground1.Color.B.ToString
            Dim SBackground2 As SolidColorBrush = CType(Application.Current.Resources("Background2"), SolidColorBrush)
            Y02 = SBackground2.Color.A.ToString & "," & SBackground2.Color.R.ToString & "," & SBackground2.Color.G.ToString & "," & SBackground2.Color.B.ToString
            Dim SBackground3 As SolidColorBrush = CType(Application.Current.Resources("Background3"), SolidColorBrush)
            Y03 = SBackground3.Color.A.ToString & "," & SBackground3.Color.R.ToString & "," & SBackground3.Color.G.ToString & "," & SBackground3.Color.B.ToString
            Dim SForeground1 As SolidColorBrush = CType(Application.Current.Resources("Foreground1"), SolidColorBrush)
            Y04 = SForeground1.Color.A.ToString & "," & SForeground1.Color.R.ToString & "," & SForeground1.Color.G.ToString & "," & SForeground1.Color.B.ToString
            Dim SForeground2 As SolidColorBrush = CType(Application.Current.Resources("Foreground2"), SolidColorBrush)
            Y05 = SForeground2.Color.A.ToString & "," & SForeground2.Color.R.ToString & "," & SForeground2.Color.G.ToString & "," & SForeground2.Color.B.ToString
            Dim SToolsround1 As SolidColorBrush = CType(Application.Current.Resources("Toolsround1"), SolidColorBrush)
            Y06 = SToolsround1.Color.A.ToString & "," & SToolsround1.Color.R.ToString & "," & SToolsround1.Color.G.ToString & "," & SToolsround1.Color.B.ToString
            Dim SToolsround2 As SolidColorBrush = CType(Application.Current.Resources("Toolsround2"), SolidColorBrush)
            Y07 = SToolsround2.Color.A.ToString & "," & SToolsround2.Color.R.ToString & "," & SToolsround2.Color.G.ToString & "," & SToolsround2.Color.B.ToString
        End If
    End Sub

    ''' <summary>
    ''' Applies the current choice to the live resources without storing anything. The user sees the
    ''' result everywhere, and WindowClose can still undo it.
    ''' </summary>
    Private Sub B_Preview_Click(sender As Object, e As RoutedEventArgs) Handles B_Preview.Click
        ' With RS = 0 all seven brushes take the picker colors. Each picker is mapped to one
        ' resource here, so Bot_Color feeds Background2 and Back_Color feeds Background3.
        If RS = 0 Then
            CType(System.Windows.Application.Current.Resources("Background1"), SolidColorBrush).Color = Sys_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Background2"), SolidColorBrush).Color = Bot_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Background3"), SolidColorBrush).Color = Back_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Foreground1"), SolidColorBrush).Color = Font1_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Foreground2"), SolidColorBrush).Color = Font2_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Toolsround1"), SolidColorBrush).Color = Tool1_Color.SelectedColor
            CType(System.Windows.Application.Current.Resources("Toolsround2"), SolidColorBrush).Color = Tool2_Color.SelectedColor
        Else
            Dim SBackground1, SBackground2 As SolidColorBrush
            SBackground1 = CType(Application.Current.Resources("Background1"), SolidColorBrush)
            SBackground2 = CType(Application.Current.Resources("Background2"), SolidColorBrush)
            ' A preset writes the same fixed opaque color (alpha 255) into both Background1 and
            ' Background2. The other five resources keep whatever they held, including colors
            ' previewed earlier.
            If RS = 1 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 17, 150, 205))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 17, 150, 205))
            ElseIf RS = 2 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 60, 61, 62))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 60, 61, 62))
            ElseIf RS = 3 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 82, 207, 133))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 82, 207, 133))
            ElseIf RS = 4 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 230, 107, 99))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 230, 107, 99))
            ElseIf RS = 5 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 218, 16, 22))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 218, 16, 22))
            ElseIf RS = 6 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 239, 156, 16))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 239, 156, 16))
            ElseIf RS = 7 Then
                UpdateColor("Background1", System.Windows.Media.Color.FromArgb(255, 77, 138, 141))
                UpdateColor("Background2", System.Windows.Media.Color.FromArgb(255, 77, 138, 141))
            End If
        End If

        ' Marks that a preview has run. The Tag is never cleared, so Apply previews on its own
        ' only when Preview was never clicked in this window.
        B_Preview.Tag = True
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, stores the live colors as the current user's skin and closes the
    ''' window. A No answer leaves the colors previewed and the window open.
    ''' </summary>
    Private Sub B_Apply_Click(sender As Object, e As RoutedEventArgs) Handles B_Apply.Click
        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Skin016"), MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Warning, Sub(type As Integer)
                                                                                                                                                         If type = System.Windows.MessageBoxResult.Yes Then
                                                                                                                                                             ' Without this step, Apply clicked with no earlier
                                                                                                                                                             ' preview would store the unchanged colors instead
                                                                                                                                                             ' of the user's selection.
                                                                                                                                                             If B_Preview.Tag Is Nothing Then B_Preview_Click(sender, e) 'Preview Color
                                                                                                                                                             SaveSkin(1) 'Save and Apply
                                                                                                                                                             ' On the normal path SaveSkin has just refreshed Y01
                                                                                                                                                             ' to Y07 to the live colors, so the restore in
                                                                                                                                                             ' WindowClose would only rewrite them. Unhooking
                                                                                                                                                             ' skips that restore.
                                                                                                                                                             RemoveHandler W.Closed, AddressOf WindowClose
                                                                                                                                                             W.Close()
                                                                                                                                                         End If
                                                                                                                                                     End Sub)
    End Sub

    ''' <summary>
    ''' Type 1 stores the colors in the SYS_USER row for UUID and then passes them to WriteSkin. Any
    ''' other value stores them in the TITLE column of SYS_BASIS row 13 and shows the C_Skin015
    ''' notice.
    ''' </summary>
    Private Sub SaveSkin(Type As Integer)
        Try
            ' Resets the shared command object before it is reused for this update.
            ClearCmdB()
            Dim SBackground1, SBackground2, SBackground3, SForeground1, SForeground2, SToolsround1, SToolsround2 As SolidColorBrush
            SBackground1 = CType(Application.Current.Resources("Background1"), SolidColorBrush)
            ' Re-capturing here, before the database call, means any later WindowClose restores
            ' the colors as of this save rather than the original ones. This holds even if the
            ' update then reports an error.
            Y01 = SBackground1.Color.A.ToString & "," & SBackground1.Color.R.ToString & "," & SBackground1.Color.G.ToString & "," & SBackground1.Color.B.ToString
            SBackground2 = CType(Application.Current.Resources("Background2"), SolidColorBrush)
            Y02 = SBackground2.Color.A.ToString & "," & SBackground2.Color.R.ToString & "," & SBackground2.Color.G.ToString & "," & SBackground2.Color.B.ToString
            SBackground3 = CType(Application.Current.Resources("Background3"), SolidColorBrush)
            Y03 = SBackground3.Color.A.ToString & "," & SBackground3.Color.R.ToString & "," & SBackground3.Color.G.ToString & "," & SBackground3.Color.B.ToString
            SForeground1 = CType(Application.Current.Resources("Foreground1"), SolidColorBrush)
            Y04 = SForeground1.Color.A.ToString & "," & SForeground1.Color.R.ToString & "," & SForeground1.Color.G.ToString & "," & SForeground1.Color.B.ToString
            SForeground2 = CType(Application.Current.Resources("Foreground2"), SolidColorBrush)
            Y05 = SForeground2.Color.A.ToString & "," & SForeground2.Color.R.ToString & "," & SForeground2.Color.G.ToString & "," & SForeground2.Color.B.ToString
            SToolsround1 = CType(Application.Current.Resources("Toolsround1"), SolidColorBrush)
            Y06 = SToolsround1.Color.A.ToString & "," & SToolsround1.Color.R.ToString & "," & SToolsround1.Color.G.ToString & "," & SToolsround1.Color.B.ToString
            SToolsround2 = CType(Application.Current.Resources("Toolsround2"), SolidColorBrush)
            Y07 = SToolsround2.Color.A.ToString & "," & SToolsround2.Color.R.ToString & "," & SToolsround2.Color.G.ToString & "," & SToolsround2.Color.B.ToString

            ' Seven "A,R,G,B" groups joined by "|", for example "255,60,61,62|255,60,61,62|…" with
            ' seven groups in the order of Y01 to Y07.
            Dim S As String = Y01 & "|" & Y02 & "|" & Y03 & "|" & Y04 & "|" & Y05 & "|" & Y06 & "|" & Y07
            ' The target row is chosen by Type. Only the user update carries a second parameter.
            If Type = 1 Then
                CmdB.CommandText = "UPDATE SYS_USER SET SKIN=@SKIN WHERE UUID=@UUID"
            Else
                CmdB.CommandText = "UPDATE SYS_BASIS SET TITLE=@SKIN WHERE ID=13"
            End If
            ' Parameters left over from an earlier use of CmdB would otherwise stay attached to
            ' this statement.
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@SKIN", S)
            If Type = 1 Then CmdB.Parameters.AddWithValue("@UUID", UUID)
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.NonQuery
            Dim rev As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            ' The update counts as successful when the result carries no error message. Only then
            ' does the user path go on to WriteSkin.
            If rev.ErrMsg = "" Then
                If Type = 1 Then
                    WriteSkin(S)
                Else
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Skin015"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                End If
            Else
                ' A database error reported through the result is shown with code E0003 and the
                ' caller is not told. Apply still closes the window afterwards.
                C1.WPF.C1MessageBox.Show(rev.ErrMsg, MsgT3 & "E0003", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' Any exception, such as a resource that is missing or not a SolidColorBrush, is shown
            ' with code E0004 instead of propagating.
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0004", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the host window closes and puts every resource back to the captured colors. This
    ''' discards unsaved previews, and after a save it rewrites the saved colors.
    ''' </summary>
    Private Sub WindowClose(sender As Object, e As EventArgs)
        Dim Vs() As String
        Vs = Split(Y01, ",")
        ' The split strings are converted to the Byte arguments of FromArgb. For "255,60,61,62"
        ' the parts become A=255, R=60, G=61 and B=62. A capture with fewer than four parts would
        ' fail on the index.
        UpdateColor("Background1", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y02, ",")
        UpdateColor("Background2", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y03, ",")
        UpdateColor("Background3", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y04, ",")
        UpdateColor("Foreground1", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y05, ",")
        UpdateColor("Foreground2", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y06, ",")
        UpdateColor("Toolsround1", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
        Vs = Split(Y07, ",")
        UpdateColor("Toolsround2", System.Windows.Media.Color.FromArgb(Vs(0), Vs(1), Vs(2), Vs(3)))
    End Sub

    ''' <summary>
    ''' Selects preset 1 for the next Preview and highlights its swatch. The other six swatch
    ''' handlers follow the same pattern for their own index.
    ''' </summary>
    Private Sub R1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R1.MouseLeftButtonDown
        RS = 1
        ' The chosen swatch gets a semi-transparent (alpha 100) stroke of width 3. Every other
        ' swatch is reset to the neutral stroke of width 1, so only one swatch looks selected at a
        ' time.
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R1.StrokeThickness = 3
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub

    ''' <summary>
    ''' Selects preset 2 and moves the highlight to R2.
    ''' </summary>
    Private Sub R2_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R2.MouseLeftButtonDown
        RS = 2
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R2.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub
    ''' <summary>
    ''' Selects preset 3 and moves the highlight to R3.
    ''' </summary>
    Private Sub R3_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R3.MouseLeftButtonDown
        RS = 3
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R3.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub
    ''' <summary>
    ''' Selects preset 4 and moves the highlight to R4.
    ''' </summary>
    Private Sub R4_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R4.MouseLeftButtonDown
        RS = 4
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R4.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub
    ''' <summary>
    ''' Selects preset 5 and moves the highlight to R5.
    ''' </summary>
    Private Sub R5_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R5.MouseLeftButtonDown
        RS = 5
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R5.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub
    ''' <summary>
    ''' Selects preset 6 and moves the highlight to R6.
    ''' </summary>
    Private Sub R6_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R6.MouseLeftButtonDown
        RS = 6
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R6.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R7.StrokeThickness = 1
    End Sub
    ''' <summary>
    ''' Selects preset 7 and moves the highlight to R7.
    ''' </summary>
    Private Sub R7_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles R7.MouseLeftButtonDown
        RS = 7
        R7.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 255, 0, 0)) : R7.StrokeThickness = 3
        R1.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R1.StrokeThickness = 1
        R2.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R2.StrokeThickness = 1
        R3.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R3.StrokeThickness = 1
        R4.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R4.StrokeThickness = 1
        R5.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R5.StrokeThickness = 1
        R6.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 239, 239, 242)) : R6.StrokeThickness = 1
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, stores the live colors in the shared basis row instead of the
    ''' user's row. It does not preview first, so it saves whatever the resources hold at that
    ''' moment.
    ''' </summary>
    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click
        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Skin014"), MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Warning, Sub(type As Integer)
                                                                                                                                                         If type = System.Windows.MessageBoxResult.Yes Then
                                                                                                                                                             ' The window stays open and WriteSkin is not called.
                                                                                                                                                             ' Because SaveSkin refreshed the capture, a later
                                                                                                                                                             ' close keeps these colors instead of reverting.
                                                                                                                                                             SaveSkin(2)
                                                                                                                                                         End If
                                                                                                                                                     End Sub)


    End Sub

    ''' <summary>
    ''' Shows or hides the custom picker panel ZDY and resizes the control to 320 or 170 to fit.
    ''' </summary>
    Private Sub TB_ZD_Click(sender As Object, e As RoutedEventArgs) Handles TB_ZD.Click
        ' IsChecked is a nullable Boolean. Only True shows the panel, and both False and an
        ' indeterminate state collapse it.
        Select Case TB_ZD.IsChecked
            Case True
                ZDY.Visibility = Windows.Visibility.Visible
                Me.Height = 320
            Case Else
                ZDY.Visibility = Windows.Visibility.Collapsed
                Me.Height = 170
        End Select
    End Sub

    ''' <summary>
    ''' Touching any picker switches Preview back to picker mode, even if a swatch is still drawn as
    ''' highlighted. The six handlers below do the same for their pickers.
    ''' </summary>
    Private Sub Sys_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Sys_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Back_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Back_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Bot_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Bot_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Font1_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Font1_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Font2_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Font2_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Tool1_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Tool1_Color.SelectedColorChanged
        RS = 0
    End Sub

    Private Sub Tool2_Color_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles Tool2_Color.SelectedColorChanged
        RS = 0
    End Sub
End Class
