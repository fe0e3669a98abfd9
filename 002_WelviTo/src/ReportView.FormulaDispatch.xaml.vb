' Picks the rows of the SYS_FORMULA table that match a formula type and a trigger event, then runs
' them one by one through an executor chosen by that type. ExeFormula builds a FormulaClosure
' holding the type, this view and the argument, and filters the rows with one of its predicates.
' It then passes each zero-based position, along with the filtered sequence, to the matching
' Exec…Formula method. LoadPB shows an indeterminate progress state while formulas run and is
' cleared before each return. The run stops at the first executor that returns False.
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
    ''' Returns True when every selected formula succeeds, or when nothing matches. Returns False on
    ''' the first executor failure or on any exception raised inside the Try block.
    ''' </summary>
    Private Function ExeFormula(ByVal T As Integer, ByVal E As Integer, ByVal A As String, ByVal ChangeAddress As String) As Boolean


        Dim DT As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_FORMULA")
        Events = True
        Dim Rs As System.Collections.Generic.IEnumerable(Of System.Data.Wpf.Sqlite.DataRow)
        ' T is the formula type and E the trigger: 1 add, 2 edit, 3 cell change, 4 button, 5 view,
        ' 6 save, 7 submit, 8 delete; the FormulaClosure predicates test the type, the trigger's
        ' EXEC flag, the workflow step and A. Any T and E pair not listed below keeps this filter,
        ' so only rows typed -1 would run.
        Dim FC As New FormulaClosure With {.FormulaType = T, .Owner = Me, .Argument = A}
        ' This is the fallback filter, kept whenever no branch below matches the T and E pair.
        Rs = DT.Rows.Where(Function(ROW) ROW.Item("FORMULATYPE") = -1)
        If T = 1 And E = 1 Then
            Rs = DT.Rows.Where(AddressOf FC.IsAddFormula)
        ElseIf T = 1 And E = 2 Then
            Rs = DT.Rows.Where(AddressOf FC.IsEditFormula)
        ElseIf T = 1 And E = 3 Then
            Rs = DT.Rows.Where(AddressOf FC.IsChangeFormula)
        ElseIf T = 1 And E = 4 Then
            Rs = DT.Rows.Where(AddressOf FC.IsManageFormula)
        ElseIf T = 1 And E = 5 Then
            Rs = DT.Rows.Where(AddressOf FC.IsViewFormula)
        ElseIf T = 1 And E = 6 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSaveFormula)
        ElseIf T = 1 And E = 7 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSubmitFormula)
        ElseIf T = 2 And E = 5 Then
            Rs = DT.Rows.Where(AddressOf FC.IsViewFormula)
        ElseIf T = 2 And E = 6 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSaveFormula)
        ElseIf T = 2 And E = 7 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSubmitFormula)
        ElseIf T = 2 And E = 8 Then
            Rs = DT.Rows.Where(AddressOf FC.IsDeleteFormula)
        ElseIf T = 2 And E = 4 Then
            Rs = DT.Rows.Where(AddressOf FC.IsManageFormula)
        ElseIf T = 3 And E = 5 And A <> "" Then
            Rs = DT.Rows.Where(AddressOf FC.IsViewFormula)
        ElseIf T = 3 And E = 7 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSubmitFormula)
        ElseIf T = 3 And E = 8 Then
            Rs = DT.Rows.Where(AddressOf FC.IsDeleteFormula)
        ElseIf T = 4 And E = 5 And A <> "" Then
            Rs = DT.Rows.Where(AddressOf FC.IsViewFormula)
        ElseIf T = 4 And E = 7 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSubmitFormula)
        ElseIf T = 4 And E = 8 Then
            Rs = DT.Rows.Where(AddressOf FC.IsDeleteFormula)
        ElseIf T = 6 And E = 5 Then
            Rs = DT.Rows.Where(AddressOf FC.IsViewFormula)
        ElseIf T = 6 And E = 7 Then
            Rs = DT.Rows.Where(AddressOf FC.IsSubmitFormula)
        ElseIf T = 6 And E = 8 Then
            Rs = DT.Rows.Where(AddressOf FC.IsDeleteFormula)
        ElseIf T = 8 And E = 4 Then
            Rs = DT.Rows.Where(AddressOf FC.IsManageFormula)
        ElseIf T = 5 And E = 4 Then
            Rs = DT.Rows.Where(AddressOf FC.IsManageFormula)
        End If

        ' The Where queries above are lazy, so predicate errors only surface here, when Rs is
        ' counted or enumerated inside this Try block.
        Try
            LoadPB.IsIndeterminate = True

            ' UnlockAgainID runs once, before any formula, and only for button-triggered runs that
            ' are not type 8 and have at least one matching row.
            If E = 4 And T <> 8 And Rs.Count > 0 Then

                Call UnlockAgainID()

            End If

            ' VB evaluates the For bound once, so Rs.Count runs its filter a single time here.
            ' Each executor receives RI - 1 and the same lazy sequence. For example, three
            ' matching rows give positions 0, 1 and 2.
            For RI = 1 To Rs.Count

                ' If T has no branch here, such as 7, each matching row is skipped and the method
                ' still returns True.
                If T = 1 Then
                    If ExecTQFormula(RI - 1, T, E, ChangeAddress, Rs) Then
                    Else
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
                    ' Only the type 5 executor also receives the argument A.
                    If ExecLBFormula(RI - 1, T, E, A, ChangeAddress, Rs) Then
                    Else
                        LoadPB.IsIndeterminate = False
                        Return False
                    End If
                End If
            Next
            LoadPB.IsIndeterminate = False

        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            Return False
        End Try
        Return True
    End Function

End Class
