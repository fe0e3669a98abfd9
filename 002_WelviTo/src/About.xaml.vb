' Fills the about box when it loads. Version and template text come from shared helpers. One of
' six fixed contact pairs is shown, picked at random unless KF holds a number. Links open in their
' default handler, and the close button shuts the hosting window W.
Imports System.Windows
Partial Public Class About
    Public W As C1.WPF.C1Window

    Private Sub About_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.TB_BB.Text = GetVerInfo(0)
        Me.TB_SQ.Text = GetTemplate()
        Dim r As New Random
        Dim n As Integer = 1
        ' With KF at 0 a random pick is made. r.Next(1, 6) excludes its upper bound, so it yields
        ' 1 to 5, and the n = 6 pair appears only when KF is 6.
        If KF = 0 Then
            n = r.Next(1, 6)
        Else
            n = KF
        End If
        If n = 1 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000001"
            Me.TB_CZ.Text = "联 系 QQ：100000001"
        ElseIf n = 2 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000002"
            Me.TB_CZ.Text = "联 系 QQ：100000002"
        ElseIf n = 3 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000003"
            Me.TB_CZ.Text = "联 系 QQ：100000003"
        ElseIf n = 4 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000004"
            Me.TB_CZ.Text = "联 系 QQ：100000004"
        ElseIf n = 5 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000005"
            Me.TB_CZ.Text = "联 系 QQ：100000005"
        ElseIf n = 6 Then
            Me.TB_DH.Text = "联系电话：000-00000000 10000000006"
            Me.TB_CZ.Text = "联 系 QQ：100000006"
        End If
    End Sub
    Private Sub Hyperlink_RequestNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        W.Close()
    End Sub
End Class
