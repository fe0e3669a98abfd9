' Saves the formula being edited in this control as one row of the SYS_FORMULA table. SaveEvent
' first checks that an execution trigger is ticked, re-parses the formula, saves the helper list
' for the chosen formula type, and generates SQL where the content must come from generation. It
' then picks INSERT or UPDATE from the IsEnable.Tag marker and binds every column from the form
' controls onto the shared CmdB command. On success it reloads the list and returns the editor to
' its idle state; on failure it shows the error and leaves the editor as it was.
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports C1.WPF.C1Chart
Imports C1.WPF.TileView
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json


Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Every early Exit Sub below leaves the database untouched, because the single write happens
    ''' only at CmdB.Execute near the end.
    ''' </summary>
    Private Sub SaveEvent()
        Dim CmdText As String = ""
        ' GetExec returning False means no execution trigger is ticked, so the save stops before
        ' any parsing or list saving.
        If GetExec() = False Then
            C1MessageBox.Show("没有勾选任何执行时机！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Stop)
            Exit Sub
        End If
        ' The formula is parsed before SaveTableList, and each later GenerateSQL call is followed
        ' by another AnalyticalFormula call so the parsed state matches the generated content.
        AnalyticalFormula(True)
        If SaveTableList() = False Then Exit Sub

        ' With IsSQL unchecked, SQL is generated every time; with it checked, generation below
        ' runs only for types whose content is still empty.
        If IsSQL.IsChecked = False Then '生成执行SQL

            If GenerateSQL(False) = False Then Exit Sub
            AnalyticalFormula(True)  '如果生成，则分析重新解析公式
        End If

        ' Each type block saves its own list first, then generates SQL only if FormulaContent is
        ' still empty. Type 6 has no block here, so it depends on typed content or on the
        ' generation above.
        If FormulaType1.IsChecked = True Then
            If SaveTQList() = False Then Exit Sub
            If Me.FormulaContent.Text = "" Then
                If GenerateSQL(False) = False Then Exit Sub
                AnalyticalFormula(True)  '如果生成，则分析重新解析公式
            End If

        End If
        If FormulaType2.IsChecked = True Or FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Then
            If SaveHXList() = False Then Exit Sub
            If Me.FormulaContent.Text = "" Then
                If GenerateSQL(False) = False Then Exit Sub
                AnalyticalFormula(True)  '如果生成，则分析重新解析公式
            End If
        End If

        ' Type 5 differs in order: it generates before SaveFillList and re-parses afterwards
        ' whether or not generation ran.
        If FormulaType5.IsChecked = True Then
            If Me.FormulaContent.Text = "" Then
                If GenerateSQL(False) = False Then Exit Sub
            End If
            If SaveFillList() = False Then Exit Sub

            AnalyticalFormula(True)  '如果生成，则分析重新解析公式

        End If
        If FormulaType8.IsChecked = True Then
            If SaveCDList() = False Then Exit Sub
            If Me.FormulaContent.Text = "" Then
                If GenerateSQL(False) = False Then Exit Sub
                AnalyticalFormula(True)  '如果生成，则分析重新解析公式
            End If

        End If

        ' This is the last check on content, reached only after every generation attempt, so an
        ' empty formula is never written.
        If Me.FormulaContent.Text = "" Then
            C1MessageBox.Show("公式内容不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Stop)
            Exit Sub
        End If

        ' CmdB is shared, so it is reset and its parameters cleared before this statement's
        ' parameters are added.
        ClearCmdB()
        ' "NEW" marks an unsaved record. Any other tag updates the existing row found by FID, and
        ' RID is not changed on update.
        If Me.IsEnable.Tag = "NEW" Then
            CmdText = "INSERT INTO SYS_FORMULA(FID,RID,SEQ,FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE,EXECADD,EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES,COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK) VALUES(@FID,@RID,@SEQ,@FORMULANAME,@ISENABLE,@FORMULATYPE,@FORMULACONTENT,@FORMULAWHERE,@FILLTABLE,@EXECADD,@EXECEDIT,@EXECVIEW,@EXECCHANGE,@EXECMANAGE,@EXECSAVE,@EXECDEL,@DELETEROW,@BUTTON,@ISCLEARALL,@ISCLEARFILL,@ISSHARE,@EXECSAVETYPE,@ISDISTINCT,@WHERESITE,@ISFILLDETAIL,@ISSQL,@FORMULAREMARK,@ISFLOW,@FLOWNODES,@COLUMNSORT,@ISPROCEDURE,@ISTOP,@ISGROUP,@ISMS,@LISTWC,@EXECSUBMIT,@ISTEMPTABLE,@ISCLEARMATCH,@ISSINGLE,@ISPREVIEW,@ISUL,@VC,@VM,@VN,@EXECBACK)"

        Else
            CmdText = "UPDATE SYS_FORMULA SET SEQ=@SEQ,FORMULANAME=@FORMULANAME,ISENABLE=@ISENABLE,FORMULATYPE=@FORMULATYPE,FORMULACONTENT=@FORMULACONTENT,FORMULAWHERE=@FORMULAWHERE,FILLTABLE=@FILLTABLE,EXECADD=@EXECADD,EXECEDIT=@EXECEDIT,EXECVIEW=@EXECVIEW,EXECCHANGE=@EXECCHANGE,EXECMANAGE=@EXECMANAGE,EXECSAVE=@EXECSAVE,EXECDEL=@EXECDEL,DELETEROW=@DELETEROW,BUTTON=@BUTTON,ISCLEARALL=@ISCLEARALL,ISCLEARFILL=@ISCLEARFILL,ISSHARE=@ISSHARE,EXECSAVETYPE=@EXECSAVETYPE,ISDISTINCT=@ISDISTINCT,WHERESITE=@WHERESITE,ISFILLDETAIL=@ISFILLDETAIL,ISSQL=@ISSQL,FORMULAREMARK=@FORMULAREMARK,ISFLOW=@ISFLOW,FLOWNODES=@FLOWNODES,COLUMNSORT=@COLUMNSORT,ISPROCEDURE=@ISPROCEDURE,ISTOP=@ISTOP,ISGROUP=@ISGROUP,ISMS=@ISMS," &
                         "LISTWC=@LISTWC,EXECSUBMIT=@EXECSUBMIT,ISTEMPTABLE=@ISTEMPTABLE,ISCLEARMATCH=@ISCLEARMATCH,ISSINGLE=@ISSINGLE,ISPREVIEW=@ISPREVIEW,ISUL=@ISUL,VC=@VC,VM=@VM,VN=@VN,EXECBACK=@EXECBACK WHERE FID=@FID"
        End If
        CmdB.Parameters.Clear()
        ' T_Name.Tag carries the record key for both the INSERT value and the UPDATE WHERE clause.
        CmdB.Parameters.AddWithValue("@FID", T_Name.Tag)
        CmdB.Parameters.AddWithValue("@RID", Me.Tag)
        CmdB.Parameters.AddWithValue("@SEQ", T_Seq.Text)
        CmdB.Parameters.AddWithValue("@FORMULAREMARK", T_Remark.Text)
        CmdB.Parameters.AddWithValue("@ISENABLE", IsEnable.IsChecked)
        ' The radio buttons map to type codes 1 to 6 and 8; no code 7 is written here.
        If FormulaType1.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "1")
        If FormulaType2.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "2")
        If FormulaType3.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "3")
        If FormulaType4.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "4")
        If FormulaType5.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "5")
        If FormulaType6.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "6")
        If FormulaType8.IsChecked = True Then CmdB.Parameters.AddWithValue("@FORMULATYPE", "8")
        ' ExecSave1 stores "0" and ExecSave2 stores "1" as the save-execution mode.
        If ExecSave1.IsChecked = True Then CmdB.Parameters.AddWithValue("@EXECSAVETYPE", "0")
        If ExecSave2.IsChecked = True Then CmdB.Parameters.AddWithValue("@EXECSAVETYPE", "1")

        CmdB.Parameters.AddWithValue("@FORMULANAME", T_Name.Text)
        CmdB.Parameters.AddWithValue("@FORMULACONTENT", FormulaContent.Text)
        CmdB.Parameters.AddWithValue("@FORMULAWHERE", FormulaWhere.Text)
        ' FILLTABLE takes the selected item's TAG from T_FillTable for type 1 or T_FillListTable
        ' for type 5. Any other type, or no selection, stores an empty string.
        If FormulaType1.IsChecked = True And T_FillTable.SelectedItem Is Nothing = False Then
            CmdB.Parameters.AddWithValue("@FILLTABLE", T_FillTable.SelectedItem.TAG)
        ElseIf FormulaType5.IsChecked = True And T_FillListTable.SelectedItem Is Nothing = False Then
            CmdB.Parameters.AddWithValue("@FILLTABLE", T_FillListTable.SelectedItem.TAG)
        Else
            CmdB.Parameters.AddWithValue("@FILLTABLE", "")
        End If
        CmdB.Parameters.AddWithValue("@EXECADD", ExecAdd.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECEDIT", ExecEdit.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECVIEW", ExecView.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECCHANGE", ExecChange.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECMANAGE", ExecManage.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECSAVE", ExecSave.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECDEL", ExecDel.IsChecked)
        CmdB.Parameters.AddWithValue("@DELETEROW", DeleteRow.IsChecked)
        CmdB.Parameters.AddWithValue("@ISCLEARALL", IsClearAll.IsChecked)
        CmdB.Parameters.AddWithValue("@ISCLEARFILL", IsClearFill.IsChecked)
        CmdB.Parameters.AddWithValue("@ISSHARE", IsShare.IsChecked)
        CmdB.Parameters.AddWithValue("@BUTTON", ButtonList.Text)
        CmdB.Parameters.AddWithValue("@ISDISTINCT", IsDistinct.IsChecked)
        CmdB.Parameters.AddWithValue("@ISPREVIEW", IsPreview.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECSUBMIT", ExecSub.IsChecked)
        CmdB.Parameters.AddWithValue("@EXECBACK", ExecBack.IsChecked)

        CmdB.Parameters.AddWithValue("@ISTEMPTABLE", IsTP.IsChecked)
        CmdB.Parameters.AddWithValue("@ISCLEARMATCH", IsPC.IsChecked)
        CmdB.Parameters.AddWithValue("@ISUL", IsUL.IsChecked)
        ' WHERESITE comes from a different box per type: TQ for 1, HX for 2 to 4, LB for 5, SC for
        ' 6, and an empty string for 8.
        If FormulaType1.IsChecked = True Then CmdB.Parameters.AddWithValue("@WHERESITE", TQ_FormulaWhere.Text)
        If FormulaType2.IsChecked = True Or FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Then CmdB.Parameters.AddWithValue("@WHERESITE", HX_FormulaWhere.Text)

        If FormulaType5.IsChecked = True Then
            CmdB.Parameters.AddWithValue("@WHERESITE", LB_FormulaWhere.Text)


            ' LISTWC packs size and eight flags into one string. For example, width 400, height
            ' 300, only IsListMax and IsListOK ticked gives
            ' "400*300|True|False|False|False|False|True|False|False". Unticked list settings or
            ' non-list types store an empty string.
            If IsListSet.IsChecked = True Then
                Dim WC As String = ""
                WC = T_ListW.Value.ToString + "*" + T_ListH.Value.ToString + "|" +
                     IsListMax.IsChecked.ToString + "|" +
                     IsListCancel.IsChecked.ToString + "|" +
                     IsListAll.IsChecked.ToString + "|" +
                     IsListIME.IsChecked.ToString + "|" +
                     IsListBS.IsChecked.ToString + "|" +
                     IsListOK.IsChecked.ToString + "|" +
                     IsListLoad.IsChecked.ToString + "|" +
                     IsListAdd.IsChecked.ToString
                CmdB.Parameters.AddWithValue("@LISTWC", WC)
            Else
                CmdB.Parameters.AddWithValue("@LISTWC", "")
            End If

        Else
            CmdB.Parameters.AddWithValue("@LISTWC", "")
        End If

        If FormulaType6.IsChecked = True Then
            CmdB.Parameters.AddWithValue("@WHERESITE", SC_FormulaWhere.Text)

        End If
        If FormulaType8.IsChecked = True Then
            CmdB.Parameters.AddWithValue("@WHERESITE", "")

        End If
        ' ISFILLDETAIL reads FillTable for type 1, FillListTable for type 5, and R_DM for type 6;
        ' all other types store False.
        If FormulaType1.IsChecked = True Then
            CmdB.Parameters.AddWithValue("@ISFILLDETAIL", FillTable.IsChecked)
        ElseIf FormulaType5.IsChecked = True Then
            CmdB.Parameters.AddWithValue("@ISFILLDETAIL", FillListTable.IsChecked)
        ElseIf FormulaType6.IsChecked = True Then
            If R_DM.IsChecked = True Then
                CmdB.Parameters.AddWithValue("@ISFILLDETAIL", True)
            Else
                CmdB.Parameters.AddWithValue("@ISFILLDETAIL", False)
            End If
        Else
            CmdB.Parameters.AddWithValue("@ISFILLDETAIL", False)
        End If

        CmdB.Parameters.AddWithValue("@ISSQL", IsSQL.IsChecked)

        CmdB.Parameters.AddWithValue("@ISFLOW", IsFlow.IsChecked)
        ' GetSelNodes supplies the flow nodes, whether or not IsFlow is ticked.
        CmdB.Parameters.AddWithValue("@FLOWNODES", GetSelNodes())
        CmdB.Parameters.AddWithValue("@COLUMNSORT", T_ColumnSort.Text)
        CmdB.Parameters.AddWithValue("@ISPROCEDURE", IsProcedure.IsChecked)
        ' The numeric value of T_Top is stored in the ISTOP column as it stands.
        CmdB.Parameters.AddWithValue("@ISTOP", T_Top.Value)
        CmdB.Parameters.AddWithValue("@ISGROUP", IsGroup.IsChecked)
        CmdB.Parameters.AddWithValue("@ISMS", MergeSingle.IsChecked)
        CmdB.Parameters.AddWithValue("@ISSINGLE", ISSingle.IsChecked)
        CmdB.Parameters.AddWithValue("@VC", VC.Text)
        CmdB.Parameters.AddWithValue("@VM", VM.Text)

        CmdB.Parameters.AddWithValue("@VN", VN.IsChecked)

        CmdB.CommandText = CmdText
        CmdB.ExecuteType = DbExecuteType.NonQuery
        ' A non-empty ErrMsg marks failure. The error is shown with code E4044 and the editor
        ' state is left unchanged so the user can correct the form and save again.
        Dim drf As DbCommandExecuteResult = CmdB.Execute
        If drf.ErrMsg <> "" Then
            C1MessageBox.Show(drf.ErrMsg, MsgT3 + "E4044", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        Else
            C1MessageBox.Show("保存表间公式完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            ' After a successful save the list is reloaded. The editor then resets: clearing "NEW"
            ' and T_Name.Tag stops a repeat save from inserting or updating the same key, the
            ' panel width returns to SPW, the list is re-enabled, and the FI6 tab is hidden.
            LoadAllData(2)
            IsEnable.Tag = ""

            SP1.Width = SPW

            B_Edit.Content = "编辑"
            FormulaList.IsEnabled = True
            FI6.Visibility = Windows.Visibility.Collapsed
            FI6.IsSelected = False
            T_Name.Tag = Nothing
            X = False
            SetYesNo(False)
        End If
        ' The formula count refreshes on both the success and the failure path.
        GetFormulaCount()
    End Sub

End Class
