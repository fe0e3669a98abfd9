' A panel that drafts a SQL statement for the row selected in GD and runs it once the user
' confirms. When the control loads, and when R1 is clicked, the statement fills NULLs in the
' selected field with a value chosen by DATATYPEID. R2 to R5 replace it with a grant or revoke
' statement on the selected table. OK rejects empty text, checks the text with SQLVerify, then
' asks for confirmation and passes the answer to ExecSQL. The caller must set W and GD before
' loading, because loading reads GD.SelectedItem.
Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.DataGrid


Partial Public Class ChildSQL
    Inherits UserControl
    ''' <summary>
    ''' Host window, closed by Cancel.
    ''' </summary>
    Public W As C1Window 'REF
    ''' <summary>
    ''' Supplies TABLENAME, FIELDNAME and DATATYPEID through SelectedItem, so a row must be selected
    ''' whenever a statement is built.
    ''' </summary>
    Public GD As C1DataGrid 'REF
#Region "窗口加载，关闭"
    Private Sub ChildSQL_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Detaching makes the default statement fill in only on the first Loaded, so a later
        ' reload does not overwrite text the user edited.
        RemoveHandler Me.Loaded, AddressOf ChildSQL_Loaded
        ' Example: DATATYPEID 1 for table T and field F gives "UPDATE T SET F=0 WHERE F IS NULL".
        ' Ids outside 0 to 6 leave T_SQL as it was.
        If GD.SelectedItem.ITEM("DATATYPEID") = 0 Or GD.SelectedItem.ITEM("DATATYPEID") = 3 Or GD.SelectedItem.ITEM("DATATYPEID") = 5 Or GD.SelectedItem.ITEM("DATATYPEID") = 6 Then '文本、日期、大文本 
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "='' WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        ElseIf GD.SelectedItem.ITEM("DATATYPEID") = 1 Or GD.SelectedItem.ITEM("DATATYPEID") = 2 Then '数字，标志
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "=0 WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        ElseIf GD.SelectedItem.ITEM("DATATYPEID") = 4 Then '公式
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "= WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        End If
    End Sub
#End Region
#Region "退出"
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
#End Region

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' The empty check comes first, so SQLVerify only ever sees text.
        If T_SQL.Text = "" Then
            C1MessageBox.Show("SQL语句不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' A True result blocks execution and shows the C_Dict028 resource message.
        If SQLVerify(3, T_SQL.Text) Then
            C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The callback gets the chosen button, which ExecSQL compares with Yes.
        C1MessageBox.Show("执行SQL更新的结果不能撤销，是否继续执行？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, Sub(a)
                                                                                                         ExecSQL(a)
                                                                                                     End Sub)
    End Sub

    ''' <summary>
    ''' Rebuilds the same statement as on load and discards any edits in T_SQL.
    ''' </summary>
    Private Sub R1_Click(sender As Object, e As RoutedEventArgs) Handles R1.Click
        If GD.SelectedItem.ITEM("DATATYPEID") = 0 Or GD.SelectedItem.ITEM("DATATYPEID") = 3 Or GD.SelectedItem.ITEM("DATATYPEID") = 5 Or GD.SelectedItem.ITEM("DATATYPEID") = 6 Then '文本、日期、大文本 
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "='' WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        ElseIf GD.SelectedItem.ITEM("DATATYPEID") = 1 Or GD.SelectedItem.ITEM("DATATYPEID") = 2 Then '数字，标志
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "=0 WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        ElseIf GD.SelectedItem.ITEM("DATATYPEID") = 4 Then '公式
            T_SQL.Text = "UPDATE " & GD.SelectedItem.ITEM("TABLENAME") & " SET " & GD.SelectedItem.ITEM("FIELDNAME") & "= WHERE " & GD.SelectedItem.ITEM("FIELDNAME") & " IS NULL"
        End If
    End Sub

    Private Sub R2_Click(sender As Object, e As RoutedEventArgs) Handles R2.Click
        ' R2 to R4 each grant one privilege on the selected table and replace the previous text.
        T_SQL.Text = "GRANT SELECT ON " & GD.SelectedItem.ITEM("TABLENAME") & " TO KBWebApp"
    End Sub

    Private Sub R3_Click(sender As Object, e As RoutedEventArgs) Handles R3.Click
        T_SQL.Text = "GRANT INSERT ON " & GD.SelectedItem.ITEM("TABLENAME") & " TO KBWebApp"
    End Sub

    Private Sub R4_Click(sender As Object, e As RoutedEventArgs) Handles R4.Click
        T_SQL.Text = "GRANT UPDATE ON " & GD.SelectedItem.ITEM("TABLENAME") & " TO KBWebApp"
    End Sub

    Private Sub R5_Click(sender As Object, e As RoutedEventArgs) Handles R5.Click
        ' Revokes all three granted privileges in one statement.
        T_SQL.Text = "REVOKE UPDATE,SELECT,INSERT ON " & GD.SelectedItem.ITEM("TABLENAME") & " FROM KbWebApp"
    End Sub

#Region "执行"
    Private Sub ExecSQL(ByVal Type As Integer)
        ' Only Yes runs the statement. Any other answer, including closing the
        ' prompt, leaves the database untouched.
        If Type = MessageBoxResult.Yes Then
            ' CmdB is shared, so it is cleared first and then set to run T_SQL as plain text with
            ' no result set.
            ClearCmdB()
            CmdB.CommandText = T_SQL.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.NonQuery
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            Dim dbres = CmdB.Execute()
            ' An empty ErrMsg counts as success. Otherwise the error text is shown with E4013
            ' appended to the title.
            If dbres.ErrMsg = "" Then
                C1MessageBox.Show("执行SQL语句完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(dbres.ErrMsg, MsgT3 & "E4013", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub
#End Region
End Class
