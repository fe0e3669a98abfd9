' Holds row predicates for ReportView: small nested classes that each keep one or a few values and
' expose Boolean functions taking a Sqlite DataRow. The simple classes compare one column (TID,
' FIELDNAME, DID or PID) with their stored value, and the TID-and-XY variants also require FIELDXY
' to equal 3. FormulaClosure keeps a formula type, the owning ReportView and a string argument.
' Its functions decide whether a formula row applies to an action by testing FORMULATYPE, one EXEC
' column and, in most of them, a shared flow clause. The fields are read on every call, so callers
' must assign them before any predicate runs.
Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    Partial Friend NotInheritable Class TidFieldXyClosure
        Inherits Object

        Public Tid As String

        Friend Function MatchesTidAndXy(ByVal Row As Data.Wpf.Sqlite.DataRow) As Boolean
            ' AndAlso short-circuits, so FIELDXY is read only for rows whose TID already equals
            ' Tid, and both parts must hold.
            Return CBool(CBool(Row.Item("TID") = Tid) AndAlso CBool(Row.Item("FIELDXY") = 3))
        End Function
    End Class
    ''' <summary>
    ''' All four functions run the same TID equality test, so any of them gives the same answer for
    ''' a given row and Tid.
    ''' </summary>
    Friend NotInheritable Class TidClosure
        Inherits Object

        Public Tid As String

        Friend Function MatchesTid1(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("TID") = Tid
        End Function

        Friend Function MatchesTid2(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("TID") = Tid
        End Function

        Friend Function MatchesTid3(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("TID") = Tid
        End Function

        Friend Function MatchesTid4(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("TID") = Tid
        End Function

    End Class

    Friend NotInheritable Class FieldNameClosure
        Inherits Object

        Public FieldName As String

        ''' <summary>
        ''' A row matches only when its FIELDNAME column equals the stored FieldName.
        ''' </summary>
        Friend Function MatchesFieldName(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            Return ROW.Item("FIELDNAME") = FieldName
        End Function

    End Class

    Friend NotInheritable Class FieldNameClosure2
        Inherits Object

        Public FieldName As String

        Friend Function MatchesFieldName(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            Return ROW.Item("FIELDNAME") = FieldName
        End Function

    End Class

    Friend NotInheritable Class TidFieldXyClosure2
        Inherits Object

        Public Tid As String

        Friend Function MatchesTidAndXy(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return CBool(CBool(Row.Item("TID") = Tid) AndAlso CBool(Row.Item("FIELDXY") = 3))
        End Function

    End Class

    Friend NotInheritable Class FieldNameClosure3
        Inherits Object

        Public FieldName As String

        Friend Function MatchesFieldName(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("FIELDNAME") = FieldName
        End Function

    End Class

    Friend NotInheritable Class FieldNameClosure4
        Inherits Object

        Public FieldName As String

        Friend Function MatchesFieldName(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("FIELDNAME") = FieldName
        End Function

    End Class

    Friend NotInheritable Class ParentClosure
        Inherits Object

        Public TreeItem As C1.WPF.C1TreeViewItem

        Friend Function MatchesParent(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            ' A row matches when its PID equals whatever value is stored in the tree item's Tag.
            ' TreeItem must be assigned first, or reading Tag raises a NullReferenceException.
            Return Row.Item("PID") = TreeItem.Tag
        End Function

    End Class

    Friend NotInheritable Class DidClosure
        Inherits Object

        Public Did As String

        Friend Function MatchesDid(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            ' A row matches only when its DID column equals the stored Did.
            Return Row.Item("DID") = Did
        End Function

    End Class

    Friend NotInheritable Class FieldNameClosure5
        Inherits Object

        Public FieldName As String

        Friend Function MatchesFieldName(Row As Data.Wpf.Sqlite.DataRow) As Boolean
            Return Row.Item("FIELDNAME") = FieldName
        End Function

    End Class

    Partial Friend NotInheritable Class FormulaClosure
        Inherits Object

        ''' <summary>
        ''' Every predicate below requires FORMULATYPE to equal this value.
        ''' </summary>
        Public FormulaType As Integer

        ''' <summary>
        ''' Supplies WNID for the flow clause, and IsHandle or UR for the handled-save and delete
        ''' predicates.
        ''' </summary>
        Public Owner As ReportView

        ''' <summary>
        ''' The change, manage and button predicates look for this value as a substring, and the
        ''' save-type predicates convert it with CInt.
        ''' </summary>
        Public Argument As String

        Friend Function IsAddFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' VB's And binds tighter than Or, so the last clause reads (ISFLOW and WNID found in
            ' FLOWNODES) Or not ISFLOW. Non-flow rows always pass it, while flow rows pass only
            ' when InStr finds WNID in FLOWNODES. And and Or do not short-circuit, so every named
            ' column is read for each row. For example, ISFLOW true, FLOWNODES "A,B" and WNID "B"
            ' give InStr 3, which makes the clause true.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                    CBool(ROW.Item("EXECADD")) And
                    CBool(ROW.Item("ISFLOW") = True And
                           InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                           Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsEditFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Uses the same flow clause as the add check, gated by EXECEDIT instead of EXECADD.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                    CBool(ROW.Item("EXECEDIT")) And
                    (CBool(ROW.Item("ISFLOW")) And InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                            Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsChangeFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Argument must also appear inside FORMULAWHERE. InStr returns its 1-based position,
            ' or 0 when it is absent.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECCHANGE")) And
                         InStr(ROW.Item("FORMULAWHERE"), Argument) > 0 And
                         (CBool(ROW.Item("ISFLOW")) And InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsManageFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Containment is accepted in either direction: Argument inside BUTTON, or FORMULANAME
            ' inside Argument. For example, Argument "Approve Order" matches a row named "Approve"
            ' even when its BUTTON text lacks "Approve Order".
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECMANAGE")) And
                         (InStr(ROW.Item("BUTTON"), Argument) > 0 Or InStr(Argument, ROW.Item("FORMULANAME")) > 0) And
                         (CBool(ROW.Item("ISFLOW")) And
                                InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsViewFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' This check has no flow clause, so any row of the type with EXECVIEW set matches
            ' whatever ISFLOW holds.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECVIEW"))
        End Function

        Friend Function IsSaveFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Requires EXECSAVE and the usual flow clause.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECSAVE")) And
                         (CBool(ROW.Item("ISFLOW")) And
                                InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                Not CBool(ROW.Item("ISFLOW")))

        End Function

        Friend Function IsSubmitFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Applies the same test as IsSubmitFormula2, 3 and 4: EXECSUBMIT plus the flow clause.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECSUBMIT")) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsHandledSaveFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' The extra And Owner.IsHandle binds inside the flow branch only. Flow rows therefore
            ' also need IsHandle true, while non-flow rows with EXECSAVE set pass regardless.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                            CBool(ROW.Item("EXECSAVE")) And
                            (CBool(ROW.Item("ISFLOW")) And
                                   InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 And Owner.IsHandle Or
                                   Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsDeleteFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Owner.UR joins the flow branch the same way, so a non-flow row with EXECDEL set
            ' passes without it.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECDEL")) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 And Owner.UR Or Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsSubmitFormula2(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECSUBMIT")) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                           Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsBackFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Requires EXECBACK and the flow clause, the same test as IsBackFormula2 and 3.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECBACK")) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                           Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsButtonFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Works like the manage check, but only the Argument-inside-BUTTON direction counts.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECMANAGE")) And
                         (InStr(ROW.Item("BUTTON"), Argument) > 0) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or Not CBool(ROW.Item("ISFLOW")))
        End Function

        Friend Function IsSaveTypeFormula(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' The last group parses as (EXECSAVETYPE = CInt(Argument) And EXECSAVETYPE = 1) Or
            ' EXECSAVETYPE = 0. A row of type 0 matches any Argument, and a row of type 1 matches
            ' only when Argument converts to 1. For example, Argument "2" against a row of type 2
            ' fails. And does not short-circuit, so CInt(Argument) runs for every row, and
            ' Argument must convert to Integer or the call throws.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                            CBool(ROW.Item("EXECSAVE")) And
                            (CBool(ROW.Item("ISFLOW")) And
                                   InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                   Not CBool(ROW.Item("ISFLOW"))) And
                            (ROW.Item("EXECSAVETYPE") = CInt(Argument) And
                             ROW.Item("EXECSAVETYPE") = 1 Or
                             ROW.Item("EXECSAVETYPE") = 0)
        End Function

        Friend Function IsSubmitFormula3(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            Return ROW.Item("FORMULATYPE") = FormulaType And
                         CBool(ROW.Item("EXECSUBMIT")) And
                         (CBool(ROW.Item("ISFLOW")) And
                               InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                Not CBool(ROW.Item("ISFLOW")))

        End Function

        Friend Function IsBackFormula2(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            Return ROW.Item("FORMULATYPE") = FormulaType And
                              CBool(ROW.Item("EXECBACK")) And
                              (CBool(ROW.Item("ISFLOW")) And
                                      InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or Not CBool(ROW.Item("ISFLOW")))

        End Function

        Friend Function IsSaveTypeFormula2(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Applies the same save-type rule as IsSaveTypeFormula, including the CInt conversion
            ' of Argument on every row.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                            CBool(ROW.Item("EXECSAVE")) And
                            (CBool(ROW.Item("ISFLOW")) And
                                   InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                   Not CBool(ROW.Item("ISFLOW"))) And
                            (ROW.Item("EXECSAVETYPE") = CInt(Argument) And
                             ROW.Item("EXECSAVETYPE") = 1 Or
                             ROW.Item("EXECSAVETYPE") = 0)
        End Function

        Friend Function IsSubmitFormula4(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Requires EXECSUBMIT and the flow clause, the same test as the other submit
            ' predicates.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                                CBool(ROW.Item("EXECSUBMIT")) And
                                (CBool(ROW.Item("ISFLOW")) And
                                       InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or Not CBool(ROW.Item("ISFLOW")))

        End Function

        Friend Function IsBackFormula3(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Requires EXECBACK and the flow clause.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                                CBool(ROW.Item("EXECBACK")) And
                                   (CBool(ROW.Item("ISFLOW")) And
                                          InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or Not CBool(ROW.Item("ISFLOW")))

        End Function

        Friend Function IsSaveFormula2(ROW As Data.Wpf.Sqlite.DataRow) As Boolean
            ' Applies the same test as IsSaveFormula: EXECSAVE plus the flow clause, with no
            ' save-type or IsHandle condition.
            Return ROW.Item("FORMULATYPE") = FormulaType And
                             CBool(ROW.Item("EXECSAVE")) And
                             (CBool(ROW.Item("ISFLOW")) And
                                    InStr(ROW.Item("FLOWNODES"), Owner.WNID) > 0 Or
                                 Not CBool(ROW.Item("ISFLOW")))
        End Function

    End Class

End Class
