Imports C1.WPF

Partial Public Class ChildField
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Must be set by the opener before either button is clicked. OK sets IsOK, then both buttons
    ''' close it; the opener's Closed handler reads the ticked users from TreeField.
    ''' </summary>
    Public w As C1Window
    Public Nodes(), NodeProperty() As String
    Public DP, ID, FDID As String
    ''' <summary>
    ''' The FIELDNAME that Fun_SourceField matches.
    ''' </summary>
    Public SourceField As String
    Public IsOK As Boolean
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True for the SYS_TABLEFIELD row of SourceField.
    ''' </summary>
    Public Function Fun_SourceField(ByVal Row As DataRow) As Boolean
        Return Row("FIELDNAME") = SourceField
    End Function

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        IsOK = True
        w.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        w.Close()
    End Sub

    ''' <summary>
    ''' Ticks or unticks every user under every department.
    ''' </summary>
    Private Sub IsAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsAll.Click
        For Each Tt As C1TreeViewItem In TreeField.Items
            CheckUser(Tt)
        Next
    End Sub
    Private Sub CheckUser(ByVal Tt As C1TreeViewItem)
        For Each Cb As C1TreeViewItem In Tt.Items
            If TypeOf Cb.Header Is System.Windows.Controls.CheckBox Then
                CType(Cb.Header, System.Windows.Controls.CheckBox).IsChecked = IsAll.IsChecked
            Else
                CheckUser(Cb)
            End If
        Next
    End Sub

End Class
