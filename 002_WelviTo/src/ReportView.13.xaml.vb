Imports System.TimeSpan

Imports System.Data.Odbc
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended
Imports C1.WPF.Excel
Imports C1.C1Excel
Imports C1.WPF
Imports Microsoft.Win32
Imports Norritia.Flow
Imports Norritia.Flow.Shapes
Imports System.Windows.Media.Animation
Imports C1.WPF.DateTimeEditors
Imports System.Globalization.CultureInfo
Imports System.Windows.Controls.Primitives
Imports Newtonsoft
Imports System.Data.Wpf
Imports System.Windows.Threading
Imports Spire.Doc
Imports Spire.Doc.Documents
Imports Spire.Xls
Imports C1.WPF.Chart

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Runs every stored formula whose type matches area T and trigger E, in row order, and returns
    ''' True only if each one succeeds.
    ''' </summary>
    Private Function ExeFormula(ByVal T As Integer, ByVal E As Integer, ByVal A As String, ByVal ChangeAddress As String) As Boolean


        Dim DT As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_FORMULA")
        Events = True
        Dim Rs As System.Collections.Generic.IEnumerable(Of System.Data.Wpf.Sqlite.DataRow)
        ' Any T and E pair not listed below keeps this filter, so only rows typed -1 would run.
        Rs = DT.Rows.Where(Function(ROW) ROW.Item("FORMULATYPE") = -1)
        If T = 1 And E = 1 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 4)
        ElseIf T = 1 And E = 2 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 22)
        ElseIf T = 1 And E = 3 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 23)
        ElseIf T = 1 And E = 4 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 35)
        ElseIf T = 1 And E = 5 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 1)
        ElseIf T = 1 And E = 6 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 0)
        ElseIf T = 1 And E = 7 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 2)
        ElseIf T = 2 And E = 5 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 7)
        ElseIf T = 2 And E = 6 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 8)
        ElseIf T = 2 And E = 7 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 9)
        ElseIf T = 2 And E = 8 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 3)
        ElseIf T = 2 And E = 4 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 10)
        ElseIf T = 3 And E = 5 And A <> "" Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 14)
        ElseIf T = 3 And E = 7 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 15)
        ElseIf T = 3 And E = 8 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 5)
        ElseIf T = 4 And E = 5 And A <> "" Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 17)
        ElseIf T = 4 And E = 7 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 18)
        ElseIf T = 4 And E = 8 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 6)
        ElseIf T = 6 And E = 5 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 26)
        ElseIf T = 6 And E = 7 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 27)
        ElseIf T = 6 And E = 8 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 13)
        ElseIf T = 8 And E = 4 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 31)
        ElseIf T = 5 And E = 4 Then
            Rs = DT.Rows.Where(Function(row) row.Item("FORMULATYPE") = 30)
        End If

        ' Any exception clears the busy indicator and returns False instead of propagating.
        Try
            LoadPB.IsIndeterminate = True

            ' Locked ids are released only for E = 4 outside T = 8, and only when at least one
            ' formula matches.
            If E = 4 And T <> 8 And Rs.Count > 0 Then

                Call UnlockAgainID()

            End If

            ' The bound is read once when the loop starts. RI is 1-based, so each executor gets a
            ' 0-based index into Rs. For example, three matches pass 0, 1 and 2.
            For RI = 1 To Rs.Count

                If T = 1 Then
                    If ExecTQFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        ' The first failed formula stops the rest, so later formulas never see a
                        ' partial result.
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 2 Then
                    If ExecHXFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 3 Then
                    If ExecBCFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 4 Then
                    If ExecXZFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 6 Then
                    If ExecSCFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 8 Then
                    If ExecCDFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                ElseIf T = 5 Then
                    If ExecLBFormula(RI - 1, T, E, A, ChangeAddress, Rs) Then
                    Else
                        Return False
                    End If
                End If
            Next
            LoadPB.IsIndeterminate = False

        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            Return False
        End Try
        ' An empty match set also returns True.
        Return True
    End Function

End Class
