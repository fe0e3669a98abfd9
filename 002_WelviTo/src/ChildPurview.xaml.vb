' Lets an operator edit one user's access rights: the template permissions for the report or chart
' kind chosen by TYPE, the user's management, design and bulletin flags, and 39
' advanced-permission check boxes. On load, the flags and stored permissions are read into the
' boxes and the Pt table, and a tree of template groups and templates is built from Gt and Mt.
' Selecting a tree node loads a grid (Tt) of that node's templates with the stored permissions
' overlaid, and the bulk controls edit Tt. On OK, SetPurview merges Tt into Pt and one transaction
' rewrites SYS_USER flags, SYS_PURVIEW rows and SYS_ADVPER rows for UGID.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Media.Imaging
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Data.Wpf.Sqlite

Imports C1.WPF
Imports C1.WPF.Document
Imports C1.WPF.RichTextBox
Imports C1.WPF.DataGrid
Partial Public Class ChildPurview
	Inherits UserControl
	''' <summary>
	''' Host window supplied by the caller; this control closes it, and sets its Tag to True after a
	''' successful save.
	''' </summary>
	Public W As C1Window    '传入窗体
	''' <summary>
	''' Id of the user whose permissions are being edited; every query and insert here filters on or
	''' writes this value as UUID.
	''' </summary>
	Public UGID As String
    Public TYPE As Integer  '0报表，1-图形
	''' <summary>
	''' Read only by LoadUser, where it can narrow the user list to users added by the current UUID.
	''' </summary>
	Public IsBrUser As Boolean    '是否是操作用户进入的界面
	''' <summary>
	''' Rows of SYS_GROUP ordered by GROUPNUMBER; the Loaded handler scans it for the root icon and
	''' LoadGroup walks it by PID to build the tree.
	''' </summary>
	Private Gt As DataTable '分类表
	''' <summary>
	''' Template rows (RID, GID, TEMPLATENAME, ICO, TEMPLATETYPE) that LoadTemp groups under their
	''' GID; which types are present depends on VerID.
	''' </summary>
	Private Mt As DataTable '模板表
	''' <summary>
	''' Grid source for the selected tree node; the bulk handlers and the grid edit it, and
	''' SetPurview merges it into Pt. It is replaced on every selection change.
	''' </summary>
	Private Tt As DataTable '操作临时表
    ''' <summary>
    ''' Working copy of the user's SYS_PURVIEW rows for the current TYPE; loaded by LoadPurview,
    ''' read by the selection overlay, rewritten by SetPurview and saved row by row on OK.
    ''' </summary>
    Private Pt As DataTable '权限表
    ''' <summary>
    ''' Other users returned by LoadUser, bound as rows to C_User2.
    ''' </summary>
    Private Ut As DataTable '用户表
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Sets control visibility by TYPE and VerID, loads the stored rights, then builds the group
    ''' tree. LoadPurview runs before the tree exists, so Pt is already filled when the first
    ''' selection overlays stored permissions onto the grid.
    ''' </summary>
    Private Sub ChildPurview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler keeps a later Loaded event (for example after the control is
        ' re-parented) from reloading the rights and rebuilding the tree a second time.
        RemoveHandler Me.Loaded, AddressOf ChildPurview_Loaded
        If TYPE = 0 Then
            ' With VerID 3 and TYPE 0, the copy option and the advanced boxes CB07 to CB11 and
            ' CB34 to CB37 are revealed; for other versions they keep their default visibility.
            If VerID = 3 Then
                IsCopy.Visibility = System.Windows.Visibility.Visible
                CB07.Visibility = System.Windows.Visibility.Visible
                CB08.Visibility = System.Windows.Visibility.Visible
                CB09.Visibility = System.Windows.Visibility.Visible
                CB10.Visibility = System.Windows.Visibility.Visible
                CB11.Visibility = System.Windows.Visibility.Visible
                CB34.Visibility = System.Windows.Visibility.Visible
                CB35.Visibility = System.Windows.Visibility.Visible
                CB36.Visibility = System.Windows.Visibility.Visible
                CB37.Visibility = System.Windows.Visibility.Visible
            End If
            LoadManage() '加载管理权限
        Else
            ' For TYPE other than 0, LoadManage is skipped and the management, bulletin, design
            ' and copy controls and the TI2 tab are collapsed.
            IsManage.Visibility = System.Windows.Visibility.Collapsed
            IsBulletin.Visibility = System.Windows.Visibility.Collapsed
            IsDesign.Visibility = System.Windows.Visibility.Collapsed
            IsCopy.Visibility = System.Windows.Visibility.Collapsed
            TI2.Visibility = System.Windows.Visibility.Collapsed
        End If
        ' On a load failure the host window is closed; LoadPurview has already shown the error
        ' message.
        If LoadPurview() = False Then
            W.Close()
        End If
        ' The tree is built only when empty, so items already present are never duplicated.
        If TreeGroup.Items.Count = 0 Then
            Try
                Dim Sp As New StackPanel
                Dim Igo As New Image
                Dim Tb As New TextBlock
                Dim Tv As New C1TreeViewItem
                Dim Scacc As SolidColorBrush = Application.Current.Resources("Foreground2")
                ClearCmdB()
                ' Two statements in one command text give two result tables: ReaderDataSet(0) is
                ' the groups and ReaderDataSet(1) the templates.
                SQL = "SELECT * FROM SYS_GROUP ORDER BY GROUPNUMBER;"
                ' VerID 1 or 4 loads only templates with TEMPLATETYPE 1; VerID 3 loads every type.
                If VerID = 1 Or VerID = 4 Then
                    SQL += "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE FROM SYS_VIEW_TEMPLATE WHERE TEMPLATETYPE=1 ORDER BY TEMPLATENUMBER ASC"
                ElseIf VerID = 3 Then
                    SQL += "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE FROM SYS_VIEW_TEMPLATE ORDER BY TEMPLATENUMBER ASC"
                End If
                With CmdB
                    .CommandText = SQL
                    .CommandType = DbCommandType.Text
                    .ExecuteType = DbExecuteType.Reader
                    Dim CER As DbCommandExecuteResult = CmdB.Execute
                    If CER.ErrMsg = "" Then
                        Gt = CER.ReaderDataSet(0)
                        Mt = CER.ReaderDataSet(1)
                        Igo.Source = New BitmapImage(New Uri("/" + "Image/GroupICO.png", UriKind.Relative))
                        ' The first group row whose PID is "-2" supplies the root icon from its
                        ' ICO blob; the loop stops at that row whether or not an icon was used.
                        For i As Integer = 1 To Gt.Rows.Count
                            If Gt.Rows(i - 1).Item("PID") = "-2" Then
                                If Gt.Rows(i - 1).Item("ICO") IsNot Nothing AndAlso Not IsDBNull(Gt.Rows(i - 1).Item("ICO")) Then
                                    Dim Big As New BitmapImage
                                    Dim Rbt() As Byte = Gt.Rows(i - 1).Item("ICO")
                                    ' A blob of zero or one byte keeps the default GroupICO.png
                                    ' image instead of being decoded.
                                    If Rbt.Length > 1 Then
                                        Big.BeginInit()
                                        Big.StreamSource = New MemoryStream(Rbt)
                                        Big.EndInit()
                                        Igo.Source = Big
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                        Tb.Text = "全部分类"
                        Tb.Foreground = Scacc
                        Tb.Margin = New Thickness(2, 3, 0, 0)
                        Tb.VerticalAlignment = VerticalAlignment.Center
                        Sp.Children.Add(Igo)
                        Sp.Children.Add(Tb)
                        Sp.Orientation = Orientation.Horizontal
                        Tv.Header = Sp
                        ' Root tag "-1": on selection, dropping the last character leaves "-",
                        ' which loads every template.
                        Tv.Tag = "-1"
                        Tv.IsExpanded = True
                        Tv.HorizontalAlignment = HorizontalAlignment.Left
                        TreeGroup.Items.Add(Tv)
                        ' Top-level groups are those whose PID is "-1", so they hang under this
                        ' root item.
                        LoadGroup("-1", Tv)
                    Else
                        C1.WPF.C1MessageBox.Show(CER.ErrMsg, "提示！", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    End If
                End With
            Catch ex As Exception
                C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1083", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    '确定按钮
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' Builds one transaction item list and submits it with a single Execute: flags update,
        ' permission delete, one insert per Pt row, advanced delete, one insert per checked box.
        ' Items are added in that order, so each delete is queued before its inserts.
        Try
            ClearCmdB()
            With CmdB
                .CommandText = "A"
                ' In Transaction mode the queued TransactionItem entries are what run; they are
                ' all sent by the one CmdB.Execute call below.
                .ExecuteType = DbExecuteType.Transaction
                Dim TI As New TransactionItem
                TI.CommandText = "UPDATE SYS_USER SET ISMANAGE=@ISMANAGE,ISDESIGN=@ISDESIGN,ISBULLETIN=@ISBULLETIN WHERE UUID=@UUID"
                TI.CommandType = DbCommandType.Text
                TI.Parameters.Clear()
                TI.Parameters.AddWithValue("@ISMANAGE", IsManage.IsChecked)
                TI.Parameters.AddWithValue("@ISDESIGN", IsDesign.IsChecked)
                TI.Parameters.AddWithValue("@ISBULLETIN", IsBulletin.IsChecked)
                TI.Parameters.AddWithValue("@UUID", UGID)
                .Transaction.Add(TI)
                ' Must run before the insert loop, because it folds the current grid's edits from
                ' Tt into Pt, which the loop then writes out.
                SetPurview()
                '删除现有所有权限
                TI = New TransactionItem
                ' The delete matches UUID alone, across both TYPE values, while the inserts below
                ' write only Pt, which LoadPurview filled for the current TYPE.
                TI.CommandText = "DELETE FROM SYS_PURVIEW WHERE UUID=@UUID"
                TI.CommandType = DbCommandType.Text
                TI.Parameters.AddWithValue("@UUID", UGID)
                .Transaction.Add(TI)
                For j As Integer = 0 To Pt.Rows.Count - 1 '保存权限表
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    ' TYPE is an Integer appended as a literal, so each inserted row carries the
                    ' kind this control was opened for.
                    TI.CommandText = "INSERT INTO SYS_PURVIEW(UUID,RID,REPORTADD,REPORTEDIT,REPORTDEL,REPORTVIEW,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT,REPORTISLOCK,REPORTUNLOCK,TYPE) VALUES(@UUID,@RID,@REPORTADD,@REPORTEDIT,@REPORTDEL,@REPORTVIEW,@REPORTOUT,@REPORTPRINT,@BATCHEXPORT,@BULKIMPORT,@REPORTISLOCK,@REPORTUNLOCK," & TYPE.ToString & ")"
                    TI.Parameters.Clear()
                    TI.Parameters.AddWithValue("@UUID", UGID)
                    TI.Parameters.AddWithValue("@RID", Pt.Rows(j).Item("RID"))
                    TI.Parameters.AddWithValue("@REPORTADD", Pt.Rows(j).Item("REPORTADD"))
                    TI.Parameters.AddWithValue("@REPORTEDIT", Pt.Rows(j).Item("REPORTEDIT"))
                    TI.Parameters.AddWithValue("@REPORTDEL", Pt.Rows(j).Item("REPORTDEL"))
                    TI.Parameters.AddWithValue("@REPORTVIEW", Pt.Rows(j).Item("REPORTVIEW"))
                    TI.Parameters.AddWithValue("@REPORTOUT", Pt.Rows(j).Item("REPORTOUT"))
                    TI.Parameters.AddWithValue("@REPORTPRINT", Pt.Rows(j).Item("REPORTPRINT"))
                    TI.Parameters.AddWithValue("@BATCHEXPORT", Pt.Rows(j).Item("BATCHEXPORT"))
                    TI.Parameters.AddWithValue("@BULKIMPORT", Pt.Rows(j).Item("BULKIMPORT"))
                    TI.Parameters.AddWithValue("@REPORTUNLOCK", Pt.Rows(j).Item("REPORTUNLOCK"))
                    TI.Parameters.AddWithValue("@REPORTISLOCK", Pt.Rows(j).Item("REPORTISLOCK"))
                    .Transaction.Add(TI)
                Next
                '保存高级权限
                ' One row per checked box, TYPE holding the box's name, as LoadPurview reads them.
                TI = New TransactionItem
                ' Deleting first and then inserting only checked boxes means an unchecked box
                ' leaves no row for this user.
                TI.CommandText = "DELETE FROM SYS_ADVPER WHERE UUID=@UUID"
                TI.CommandType = DbCommandType.Text
                TI.Parameters.AddWithValue("@UUID", UGID)
                .Transaction.Add(TI)
                ' Visibility is not checked here, so a hidden box that LoadPurview checked is
                ' saved again.
                For Each CB As CheckBox In {CB01, CB02, CB03, CB04, CB05, CB06, CB07, CB08, CB09, CB10, CB11, CB12, CB13, CB14, CB15, CB16, CB17, CB18, CB19, CB20,
                                            CB21, CB22, CB23, CB24, CB25, CB26, CB27, CB28, CB29, CB30, CB31, CB32, CB33, CB34, CB35, CB36, CB37, CB38, CB39}
                    If CB.IsChecked = True Then
                        TI = New TransactionItem
                        TI.CommandText = "INSERT INTO SYS_ADVPER(UUID,TYPE) VALUES(@UUID,@TYPE)"
                        TI.CommandType = DbCommandType.Text
                        TI.Parameters.AddWithValue("@UUID", UGID)
                        TI.Parameters.AddWithValue("@TYPE", CB.Name)
                        .Transaction.Add(TI)
                    End If
                Next
                Dim DCER As DbCommandExecuteResult = CmdB.Execute
                ' On a database error the message is shown and the window stays open; W.Tag is not
                ' set and nothing below runs.
                If DCER.ErrMsg <> "" Then
                    C1.WPF.C1MessageBox.Show(DCER.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    Exit Try
                End If
                ' When the control's Tag equals the edited user's id, the shared UserBulletin flag
                ' is updated to the value just saved.
                If Me.Tag = UGID Then
                    UserBulletin = IsBulletin.IsChecked
                End If
                ' Tag True tells the window's owner that the save succeeded.
                W.Tag = True
                W.Close()
            End With
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1085", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub
    '取消按钮
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Closes without saving; edits held in Tt, Pt and the check boxes are discarded, and W.Tag
        ' is not set.
        W.Close()
    End Sub
    '加载分组
    Private Sub LoadGroup(ByVal GID As String, ByVal Tr As C1.WPF.C1TreeViewItem)
        ' Adds a tree item for every Gt row whose PID equals GID, then recurses into that group
        ' and appends its templates. For each group, subgroups are therefore added before its
        ' templates.
        For i As Integer = 1 To Gt.Rows.Count
            If Gt.Rows(i - 1).Item("PID") = GID Then
                Dim Sp As New StackPanel
                Dim Igo As New Image
                Dim Tb As New TextBlock
                Dim TtColor As SolidColorBrush = Application.Current.Resources("Foreground2")
                Dim Tv As New C1TreeViewItem
                ' Default group icon, replaced by the row's ICO blob when it holds more than one
                ' byte.
                Igo.Source = New BitmapImage(New Uri("/" + "Image/GroupICO.png", UriKind.Relative))
                If Gt.Rows(i - 1).Item("ICO") IsNot Nothing AndAlso Not IsDBNull(Gt.Rows(i - 1).Item("ICO")) Then
                    Dim Big As New BitmapImage
                    Dim Rbt() As Byte = Gt.Rows(i - 1).Item("ICO")
                    If Rbt.Length > 1 Then
                        Big.BeginInit()
                        Big.StreamSource = New MemoryStream(Rbt)
                        Big.EndInit()
                        Igo.Source = Big
                    End If
                End If
                Tb.Text = Gt.Rows(i - 1).Item("GROUPNAME")
                Tb.Foreground = TtColor
                Tb.Margin = New Thickness(2, 3, 0, 0)
                Tb.VerticalAlignment = VerticalAlignment.Center
                Sp.Children.Add(Igo)
                Sp.Children.Add(Tb)
                Sp.Orientation = Orientation.Horizontal
                Tv.Header = Sp
                ' The "G" suffix marks a group; LoadTemp and GetGroupID strip or test it, and
                ' templates use "T".
                Tv.Tag = Gt.Rows(i - 1).Item("GID") + "G"
                ' Expansion is set only when ISEXPANDED is False; other rows keep the tree item's
                ' default state.
                If Gt.Rows(i - 1).Item("ISEXPANDED") = False Then
                    Tv.IsExpanded = True
                End If
                Tv.IsTabStop = True
                Tv.HorizontalAlignment = HorizontalAlignment.Left
                Tr.Items.Add(Tv)
                ' Subgroups are loaded before LoadTemp, so GetGroupID later finds every descendant
                ' group already in the tree.
                LoadGroup(Gt.Rows(i - 1).Item("GID"), Tv)
                LoadTemp(Tv)
            End If
        Next
    End Sub
    '加载模板
    Private Sub LoadTemp(ByVal Tvi As C1.WPF.C1TreeViewItem)
        ' Adds one leaf item per Mt row whose GID matches the group item's tag. The icon comes
        ' from TEMPLATETYPE and can be overridden by the row's ICO blob; any error is shown in a
        ' message and the group is left with whatever leaves were already added.
        Try
            ' Drops the trailing "G": tag "12G" gives GID "12".
            Dim TaL As String = Strings.Left(Tvi.Tag, Tvi.Tag.length - 1)
			' Only templates that the VerID-dependent query put into Mt can appear here.
			Dim Sel As IEnumerable(Of DataRow) = From Row As DataRow In Mt.Rows Where Row.Item("GID") = TaL
			Dim msRID As String
			Dim TN As String
			Dim TyID As Integer
            For i As Integer = 1 To Sel.Count
				msRID = Sel(i - 1).Item("RID").ToString
				TN = Sel(i - 1).Item("TEMPLATENAME")
				TyID = Sel(i - 1).Item("TEMPLATETYPE")
				Dim Sp As New StackPanel
				Dim Igo As New Image
                Dim Tb As New TextBlock
                Dim TtColor As SolidColorBrush = Application.Current.Resources("Foreground2")
                Dim Tv As New C1TreeViewItem
				' Types 1, 2 and 3 get a built-in icon; any other type has no image unless the ICO
				' blob supplies one.
				If TyID = 1 Then    'Excel
					Igo.Source = New BitmapImage(New Uri("/" + "Image/ExcelICO.png", UriKind.Relative))
				ElseIf TyID = 2 Then    'OLAP
					Igo.Source = New BitmapImage(New Uri("/" + "Image/OlapICO.png", UriKind.Relative))
				ElseIf TyID = 3 Then    '图形
					Igo.Source = New BitmapImage(New Uri("/" + "Image/ChartICO.png", UriKind.Relative))
				End If
				If Sel(i - 1).Item("ICO") IsNot Nothing AndAlso Not IsDBNull(Sel(i - 1).Item("ICO")) Then
					Dim Big As New BitmapImage
					Dim Rbt() As Byte = Sel(i - 1).Item("ICO")
					If Rbt.Length > 1 Then
						Big.BeginInit()
						Big.StreamSource = New MemoryStream(Rbt)
						Big.EndInit()
						Igo.Source = Big
					End If
				End If
				Tb.Text = TN
				Tb.Foreground = TtColor
				Tb.Margin = New Thickness(2, 3, 0, 0)
				Tb.VerticalAlignment = VerticalAlignment.Center
				Sp.Children.Add(Igo)
				Sp.Children.Add(Tb)
				Sp.Orientation = Orientation.Horizontal
				Tv.Header = Sp
				' Tag is RID plus "T", which the selection handler reads as a single template.
				Tv.Tag = msRID & "T"
				Tv.HorizontalAlignment = HorizontalAlignment.Left
				Tvi.Items.Add(Tv)
			Next
		Catch ex As Exception
			C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1087", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
		End Try
	End Sub
    '加载管理设计公告
    Private Sub LoadManage()
        ' Loads the edited user's management, design and bulletin flags into their boxes, then
        ' sets which of those boxes and the TI2 tab are visible, depending on the current UUID,
        ' UserDesign and UGID.
        Try
            ClearCmdB()
            With CmdB
                ' UGID is placed inside quotes in the SQL text, not passed as a parameter.
                .CommandText = "SELECT ISMANAGE,ISDESIGN,ISBULLETIN FROM SYS_USER WHERE UUID='" & UGID & "'"
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
                Dim CER As DbCommandExecuteResult = CmdB.Execute
                If CER.ErrMsg = "" Then
                    ' With no matching user row the three boxes keep their previous state.
                    If CER.ReaderResult.Rows.Count > 0 Then
                        IsManage.IsChecked = CER.ReaderResult.Rows(0).Item("ISMANAGE")
                        IsDesign.IsChecked = CER.ReaderResult.Rows(0).Item("ISDESIGN")
                        IsBulletin.IsChecked = CER.ReaderResult.Rows(0).Item("ISBULLETIN")
                    End If
                    ' When the current UUID is not the fixed UUID, management, bulletin and the
                    ' advanced tab are hidden, whoever UGID is. Only the fixed UUID sees those
                    ' three and design in every case.
                    If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                        IsManage.Visibility = System.Windows.Visibility.Collapsed
                        IsBulletin.Visibility = System.Windows.Visibility.Collapsed
                        TI2.Visibility = System.Windows.Visibility.Collapsed
                        ' Design is hidden when UserDesign is not set.
                        If Not UserDesign Then
                            IsDesign.Visibility = System.Windows.Visibility.Collapsed
                        Else
                            ' When UserDesign is set and UGID is the fixed UUID, IsDesign keeps
                            ' whatever visibility it already had.
                            If UGID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                                IsDesign.Visibility = System.Windows.Visibility.Visible
                            End If
                        End If
                    Else
                        IsManage.Visibility = System.Windows.Visibility.Visible
                        IsDesign.Visibility = System.Windows.Visibility.Visible
                        IsBulletin.Visibility = System.Windows.Visibility.Visible
                        TI2.Visibility = System.Windows.Visibility.Visible
                    End If
                Else
                    C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3 & "E1088", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                End If
                ' Drops the reference to the result table once the flags have been read.
                CER.ReaderResult = Nothing
            End With
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1089", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub
    '加载权限表
    Private Function LoadPurview() As Boolean
        ' Loads Pt and checks the advanced boxes, returning True on success and False on a
        ' database error or exception, after showing the message. The Loaded handler closes the
        ' window on False.
        Try
            ClearCmdB()
            ' First statement gives this user's permission rows for the current TYPE only; the
            ' second gives the stored advanced-permission names.
            SQL = "SELECT * FROM SYS_PURVIEW WHERE UUID='" & UGID & "' AND TYPE=" & TYPE.ToString & ";"
            SQL += "SELECT TYPE FROM SYS_ADVPER WHERE UUID='" & UGID & "'"
            With CmdB
                .CommandText = SQL
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
                Dim CER As DbCommandExecuteResult = CmdB.Execute
                If CER.ErrMsg = "" Then
                    ' Pt keeps the SYS_PURVIEW columns, so SetPurview can create new rows with
                    ' Pt.NewRow and the save loop can read them by name.
                    Pt = CER.ReaderDataSet(0)
                    ' Each stored TYPE naming CB01 to CB39 checks that box; no box is ever
                    ' unchecked here, and other names are ignored.
                    For i As Integer = 1 To CER.ReaderDataSet(1).Rows.Count
                        If CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB01" Then
                            CB01.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB02" Then
                            CB02.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB03" Then
                            CB03.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB04" Then
                            CB04.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB05" Then
                            CB05.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB06" Then
                            CB06.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB07" Then
                            CB07.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB08" Then
                            CB08.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB09" Then
                            CB09.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB10" Then
                            CB10.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB11" Then
                            CB11.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB12" Then
                            CB12.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB13" Then
                            CB13.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB14" Then
                            CB14.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB15" Then
                            CB15.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB16" Then
                            CB16.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB17" Then
                            CB17.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB18" Then
                            CB18.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB19" Then
                            CB19.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB20" Then
                            CB20.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB21" Then
                            CB21.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB22" Then
                            CB22.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB23" Then
                            CB23.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB24" Then
                            CB24.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB25" Then
                            CB25.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB26" Then
                            CB26.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB27" Then
                            CB27.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB28" Then
                            CB28.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB29" Then
                            CB29.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB30" Then
                            CB30.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB31" Then
                            CB31.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB32" Then
                            CB32.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB33" Then
                            CB33.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB34" Then
                            CB34.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB35" Then
                            CB35.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB36" Then
                            CB36.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB37" Then
                            CB37.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB38" Then
                            CB38.IsChecked = True
                        ElseIf CER.ReaderDataSet(1).Rows(i - 1).Item("TYPE").ToString = "CB39" Then
                            CB39.IsChecked = True
                        End If
                    Next
                Else
                    C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3 & "E1090", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    Return False
                End If
                CER.ReaderDataSet = Nothing
                ' Forces a collection after the result set reference has been dropped.
                GC.Collect()
                Return True
            End With
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1091", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    '加载用户
    Private Sub LoadUser()
        ' Fills C_User1 with one combo item per other user (content USERNAME, tag UUID) and binds
        ' the same rows to C_User2, each with an XZ column preset to 'FALSE'. Items are appended
        ' to whatever C_User1 already holds.
        Try
            ClearCmdB()
            ' Every other user is listed unless IsBrUser is True and UUID differs from the fixed
            ' UUID. In that case only users whose ADDUID is the current UUID are listed. The
            ' edited user is always left out.
            If IsBrUser = False Or UUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                CmdB.CommandText = "SELECT 'FALSE' AS XZ,USERNAME,UUID FROM SYS_USER WHERE UUID<>'" & UGID & "' ORDER BY SEQ"
            Else
                CmdB.CommandText = "SELECT 'FALSE' AS XZ,USERNAME,UUID FROM SYS_USER WHERE UUID<>'" & UGID & "' AND ADDUID='" & UUID & "' ORDER BY SEQ"
            End If
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim DCER As DbCommandExecuteResult = CmdB.Execute
            If DCER.ErrMsg = "" Then
                ' Ut is kept as a field so C_User2 stays bound to its rows.
                Ut = DCER.ReaderResult
                C_User2.ItemsSource = Ut.Rows
                For i As Integer = 1 To Ut.Rows.Count
                    Dim CBI As New C1.WPF.C1ComboBoxItem
                    CBI.Content = Ut.Rows(i - 1).Item("USERNAME").ToString
                    CBI.Tag = Ut.Rows(i - 1).Item("UUID").ToString
                    C_User1.Items.Add(CBI)
                Next
            Else
                C1.WPF.C1MessageBox.Show(DCER.ErrMsg, MsgT3 & "E1092", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            DCER.ReaderResult = Nothing
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1093", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub
	'选中分组后的事件
	Private Sub TreeGroup_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TreeGroup.SelectionChanged
		' Parses the item tag into its last character (kind) and the rest (id), then loads that
		' node's templates into Tt. Example: tag "25T" gives TaR "T" and TaL "25"; root tag "-1"
		' gives TaL "-".
		Dim TGt1 As String = TreeGroup.SelectedItem.Tag
		Dim TaR As String = Strings.Right(TGt1, 1)
		Dim TaL As String = Strings.Left(TGt1, TGt1.Length - 1)
		' The bulk boxes and the quick menu act on the whole new grid, so they are reset before it
		' loads.
		IsAll.IsChecked = False
		IsFill.IsChecked = False
		IsOut.IsChecked = False
		IsOutput.IsChecked = False
		IsPrint.IsChecked = False
		IsInput.IsChecked = False
		C_EDV.SelectedIndex = -1
		Try
			' A tag of one character leaves TaL empty, and nothing is loaded; the Exit Sub happens
			' before the grid is cleared.
			If TaL = "" Then Exit Sub
			If TaL <> "-" Then
				If TaR = "T" Then '模板
					' A template selection quotes its RID alone, so the query returns just that
					' template.
					TaL = "'" & TaL & "'"
				Else '分组
					' A group selection lists itself and all descendant groups. Example: group 5
					' with subgroup 7 that holds subgroup 9 gives "'A','5','7','9'", since
					' GetGroupID returns ",'7','9'".
					TaL = "'A','" & TaL & "'" & GetGroupID(TreeGroup.SelectedItem)
				End If
			End If
			ClearCmdB()
			DataPurview.IsLoading = True
			DataPurview.ItemsSource = Nothing
			If TaL = "-" Then
				' The root loads every template, without the TEMPLATETYPE filter used when
				' building the tree.
				CmdB.CommandText = "SELECT RID,'FALSE' AS XZ,TEMPLATENUMBER,TEMPLATENAME,'FALSE' AS REPORTADD,'全部' AS REPORTEDIT,'全部' AS REPORTDEL,'全部' AS REPORTVIEW,'FALSE' AS REPORTOUT,'FALSE' AS REPORTPRINT,'FALSE' BATCHEXPORT,'FALSE' AS BULKIMPORT,'FALSE' AS REPORTUNLOCK,'FALSE' AS REPORTISLOCK FROM SYS_VIEW_TEMPLATE ORDER BY TEMPLATENUMBER"
			Else
				' The same quoted list is tested against RID and GID, so one IN list serves both
				' the template case and the group case.
				CmdB.CommandText = "SELECT RID,'FALSE' AS XZ,TEMPLATENUMBER,TEMPLATENAME,'FALSE' AS REPORTADD,'全部' AS REPORTEDIT,'全部' AS REPORTDEL,'全部' AS REPORTVIEW,'FALSE' AS REPORTOUT,'FALSE' AS REPORTPRINT,'FALSE' BATCHEXPORT,'FALSE' AS BULKIMPORT,'FALSE' AS REPORTUNLOCK,'FALSE' AS REPORTISLOCK FROM SYS_VIEW_TEMPLATE WHERE RID IN (" & TaL & ") OR GID IN (" & TaL & ") ORDER BY TEMPLATENUMBER"
			End If
			CmdB.ExecuteType = DbExecuteType.Reader
			CmdB.CommandType = DbCommandType.Text
			Dim CER As DbCommandExecuteResult = CmdB.Execute
			If Tt Is Nothing = False Then Tt = Nothing
			If CER.ErrMsg = "" Then
				Tt = CER.ReaderResult
				CER.ReaderResult = Nothing
				' Templates found in Pt are marked selected (XZ True) and take their stored flags;
				' others keep the query defaults, which are unselected with edit, delete and view
				' set to the first of the scope values.
				For i As Integer = 0 To Tt.Rows.Count - 1
					For j As Integer = 0 To Pt.Rows.Count - 1
                        If Tt.Rows(i).Item("RID") = Pt.Rows(j).Item("RID") Then
                            Tt.Rows(i).Item("XZ") = True
                            Tt.Rows(i).Item("REPORTADD") = Pt.Rows(j).Item("REPORTADD")
                            Tt.Rows(i).Item("REPORTEDIT") = Pt.Rows(j).Item("REPORTEDIT")
                            Tt.Rows(i).Item("REPORTDEL") = Pt.Rows(j).Item("REPORTDEL")
                            Tt.Rows(i).Item("REPORTVIEW") = Pt.Rows(j).Item("REPORTVIEW")
                            Tt.Rows(i).Item("REPORTOUT") = Pt.Rows(j).Item("REPORTOUT")
                            Tt.Rows(i).Item("REPORTPRINT") = Pt.Rows(j).Item("REPORTPRINT")
                            Tt.Rows(i).Item("BATCHEXPORT") = Pt.Rows(j).Item("BATCHEXPORT")
                            Tt.Rows(i).Item("BULKIMPORT") = Pt.Rows(j).Item("BULKIMPORT")
                            Tt.Rows(i).Item("REPORTUNLOCK") = Pt.Rows(j).Item("REPORTUNLOCK")
                            Tt.Rows(i).Item("REPORTISLOCK") = Pt.Rows(j).Item("REPORTISLOCK")
                            ' Stops at the first Pt row with the same RID.
                            Exit For
                        End If
                    Next
                Next
                ' The grid is bound to a list of Tt's rows, so edits in the grid and in the bulk
                ' handlers change Tt itself.
                DataPurview.ItemsSource = Tt.Rows.ToList
                DataPurview.IsLoading = False
            Else
                DataPurview.IsLoading = False
                C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3 & "E1094", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            DataPurview.IsLoading = False
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E1095", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub
    '获取分组ID 2017-3-23
    Private Function GetGroupID(ByVal TVI As C1.WPF.C1TreeViewItem) As String
        ' Returns ",'id'" for every descendant group of TVI, depth first, skipping template items;
        ' a group with no subgroups returns an empty string. The leading comma lets the caller
        ' append the result directly after its own quoted id.
        Dim GTmp As String = ""
        Dim Tr As C1.WPF.C1TreeViewItem
        Dim stmp As String
        For i As Integer = 1 To TVI.Items.Count
            Tr = TVI.Items(i - 1)
            stmp = Strings.Right(Tr.Tag, 1)
            ' Only items tagged "G" are followed, so templates under a group add nothing.
            If stmp = "G" Then
                GTmp &= ",'" & Strings.Left(Tr.Tag.ToString, Tr.Tag.ToString.Length - 1) & "'"
                GTmp &= GetGroupID(Tr)
            End If
        Next
        Return GTmp
    End Function
    '设定权限
    Private Sub SetPurview()
        ' Merges the current grid into Pt: for each Tt row, the first Pt row with the same RID is
        ' removed, and a new row is added from Tt only if XZ is True. Example: Pt holds RIDs 1, 2
        ' and 3 and Tt shows 2 (unselected) and 4 (selected), which leaves 1, 3 and 4. Pt rows not
        ' shown in the grid are untouched, and only the grid of the node selected last is merged,
        ' since Tt is replaced on each selection.
        If Tt Is Nothing Then Exit Sub
        Dim DRow As DataRow
        For i As Integer = 0 To Tt.Rows.Count - 1
            For j As Integer = 0 To Pt.Rows.Count - 1
                If Tt.Rows(i).Item("RID") = Pt.Rows(j).Item("RID") Then
                    ' Removing by index and leaving the inner loop at once keeps the removal from
                    ' disturbing the loop over Pt.
                    Pt.Rows.RemoveAt(j)
                    Exit For
                End If
            Next
            If Tt.Rows(i).Item("XZ") = True Then
                DRow = Pt.NewRow
                DRow.Item("UUID") = UGID
                DRow.Item("RID") = Tt.Rows(i).Item("RID")
                DRow.Item("REPORTADD") = Tt.Rows(i).Item("REPORTADD")
                DRow.Item("REPORTEDIT") = Tt.Rows(i).Item("REPORTEDIT")
                DRow.Item("REPORTDEL") = Tt.Rows(i).Item("REPORTDEL")
                DRow.Item("REPORTVIEW") = Tt.Rows(i).Item("REPORTVIEW")
                DRow.Item("REPORTOUT") = Tt.Rows(i).Item("REPORTOUT")
                DRow.Item("REPORTPRINT") = Tt.Rows(i).Item("REPORTPRINT")
                DRow.Item("BATCHEXPORT") = Tt.Rows(i).Item("BATCHEXPORT")
                DRow.Item("BULKIMPORT") = Tt.Rows(i).Item("BULKIMPORT")
                DRow.Item("REPORTUNLOCK") = Tt.Rows(i).Item("REPORTUNLOCK")
                DRow.Item("REPORTISLOCK") = Tt.Rows(i).Item("REPORTISLOCK")
                ' New rows go to the end of Pt, so saved order follows the merge, not
                ' TEMPLATENUMBER.
                Pt.Rows.Add(DRow)
            End If
        Next
    End Sub
    '是否选择全部
    Private Sub IsAll_Click(sender As Object, e As RoutedEventArgs) Handles IsAll.Click
        ' Sets XZ on every row of the current grid only; other nodes' permissions in Pt are not
        ' affected until their grid is loaded and saved.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("XZ") = IsAll.IsChecked
        Next
    End Sub
    '是否添加权限
    Private Sub IsFill_Click(sender As Object, e As RoutedEventArgs) Handles IsFill.Click
        ' Same pattern as IsAll: copies the box's state into REPORTADD for every row currently in
        ' Tt.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("REPORTADD") = IsFill.IsChecked
        Next
    End Sub
    '是否选择全部输出
    Private Sub IsOut_Click(sender As Object, e As RoutedEventArgs) Handles IsOut.Click
        ' Copies the box's state into REPORTOUT for every row currently in Tt.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("REPORTOUT") = IsOut.IsChecked
        Next
    End Sub
    '是否选择全部打印
    Private Sub IsPrint_Click(sender As Object, e As RoutedEventArgs) Handles IsPrint.Click
        ' Copies the box's state into REPORTPRINT for every row currently in Tt.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("REPORTPRINT") = IsPrint.IsChecked
        Next
    End Sub
    '批量输出
    Private Sub IsOutput_Click(sender As Object, e As RoutedEventArgs) Handles IsOutput.Click
        ' Copies the box's state into BATCHEXPORT for every row currently in Tt.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("BATCHEXPORT") = IsOutput.IsChecked
        Next
    End Sub
    '批量导入
    Private Sub IsInput_Click(sender As Object, e As RoutedEventArgs) Handles IsInput.Click
        ' Copies the box's state into BULKIMPORT for every row currently in Tt.
        If Tt Is Nothing Then Exit Sub
        For i As Integer = 1 To Tt.Rows.Count
            Tt.Rows(i - 1).Item("BULKIMPORT") = IsInput.IsChecked
        Next
    End Sub
    '是否复制
    Private Sub IsCopy_Click(sender As Object, e As RoutedEventArgs) Handles IsCopy.Click
        ' Shows the CopyPurview panel only while IsCopy is checked.
        If IsCopy.IsChecked = True Then
            CopyPurview.Visibility = System.Windows.Visibility.Visible
        Else
            CopyPurview.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub
    '忽略其他人
    Private Sub C_Copy1_Click(sender As Object, e As RoutedEventArgs) Handles C_Copy1.Click
        ' C_Copy1 and C_Copy2 act as a pair: clicking either one clears the other.
        C_Copy2.IsChecked = False
    End Sub
    '选择其他人
    Private Sub C_Copy2_Click(sender As Object, e As RoutedEventArgs) Handles C_Copy2.Click
        C_Copy1.IsChecked = False
    End Sub
    '快捷菜单
    Private Sub C_EDV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles C_EDV.SelectionChanged
        ' Maps the quick-menu index to a column value for every row of Tt. Indices 0 to 4 set
        ' REPORTEDIT, 5 to 9 REPORTDEL and 10 to 14 REPORTVIEW, each block using the same five
        ' scope strings in the same order. Example: index 12 is the third value of the view block.
        ' Indices 15 and 16 set REPORTUNLOCK True and False, and 17 and 18 set REPORTISLOCK; -1,
        ' set on each new selection, changes nothing.
        If Tt Is Nothing Then Exit Sub
        If C_EDV.SelectedIndex = 0 Then '编辑
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTEDIT") = "全部"
            Next
        ElseIf C_EDV.SelectedIndex = 1 Then '编辑
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTEDIT") = "本部门"
            Next
        ElseIf C_EDV.SelectedIndex = 2 Then '编辑
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTEDIT") = "本部门及下级部门"
            Next
        ElseIf C_EDV.SelectedIndex = 3 Then '编辑
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTEDIT") = "本人"
            Next
        ElseIf C_EDV.SelectedIndex = 4 Then '编辑
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTEDIT") = "无权限"
            Next
        ElseIf C_EDV.SelectedIndex = 5 Then '删除
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTDEL") = "全部"
            Next
        ElseIf C_EDV.SelectedIndex = 6 Then '删除
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTDEL") = "本部门"
            Next
        ElseIf C_EDV.SelectedIndex = 7 Then '删除
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTDEL") = "本部门及下级部门"
            Next
        ElseIf C_EDV.SelectedIndex = 8 Then '删除
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTDEL") = "本人"
            Next
        ElseIf C_EDV.SelectedIndex = 9 Then '删除
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTDEL") = "无权限"
            Next
        ElseIf C_EDV.SelectedIndex = 10 Then '浏览
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTVIEW") = "全部"
            Next
        ElseIf C_EDV.SelectedIndex = 11 Then '浏览
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTVIEW") = "本部门"
            Next
        ElseIf C_EDV.SelectedIndex = 12 Then '浏览
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTVIEW") = "本部门及下级部门"
            Next
        ElseIf C_EDV.SelectedIndex = 13 Then '浏览
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTVIEW") = "本人"
            Next
        ElseIf C_EDV.SelectedIndex = 14 Then '浏览
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTVIEW") = "无权限"
            Next
        ElseIf C_EDV.SelectedIndex = 15 Then '解锁
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTUNLOCK") = True
            Next
        ElseIf C_EDV.SelectedIndex = 16 Then '解锁
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTUNLOCK") = False
            Next
        ElseIf C_EDV.SelectedIndex = 17 Then '锁定
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTISLOCK") = True
            Next
        ElseIf C_EDV.SelectedIndex = 18 Then '锁定
            For i As Integer = 1 To Tt.Rows.Count
                Tt.Rows(i - 1).Item("REPORTISLOCK") = False
            Next
        End If
    End Sub
    '选择全部高级权限
    Private Sub IsAdvAll_Click(sender As Object, e As RoutedEventArgs) Handles IsAdvAll.Click
        ' Copies the master box's state into all 39 advanced boxes, including any that are hidden
        ' for the current VerID, so those are saved too.
        CB01.IsChecked = IsAdvAll.IsChecked
        CB02.IsChecked = IsAdvAll.IsChecked
        CB03.IsChecked = IsAdvAll.IsChecked
        CB04.IsChecked = IsAdvAll.IsChecked
        CB05.IsChecked = IsAdvAll.IsChecked
        CB06.IsChecked = IsAdvAll.IsChecked
        CB07.IsChecked = IsAdvAll.IsChecked
        CB08.IsChecked = IsAdvAll.IsChecked
        CB09.IsChecked = IsAdvAll.IsChecked
        CB10.IsChecked = IsAdvAll.IsChecked
        CB11.IsChecked = IsAdvAll.IsChecked
        CB12.IsChecked = IsAdvAll.IsChecked
        CB13.IsChecked = IsAdvAll.IsChecked
        CB14.IsChecked = IsAdvAll.IsChecked
        CB15.IsChecked = IsAdvAll.IsChecked
        CB16.IsChecked = IsAdvAll.IsChecked
        CB17.IsChecked = IsAdvAll.IsChecked
        CB18.IsChecked = IsAdvAll.IsChecked
        CB19.IsChecked = IsAdvAll.IsChecked
        CB20.IsChecked = IsAdvAll.IsChecked
        CB21.IsChecked = IsAdvAll.IsChecked
        CB22.IsChecked = IsAdvAll.IsChecked
        CB23.IsChecked = IsAdvAll.IsChecked
        CB24.IsChecked = IsAdvAll.IsChecked
        CB25.IsChecked = IsAdvAll.IsChecked
        CB26.IsChecked = IsAdvAll.IsChecked
        CB27.IsChecked = IsAdvAll.IsChecked
        CB28.IsChecked = IsAdvAll.IsChecked
        CB29.IsChecked = IsAdvAll.IsChecked
        CB30.IsChecked = IsAdvAll.IsChecked
        CB31.IsChecked = IsAdvAll.IsChecked
        CB32.IsChecked = IsAdvAll.IsChecked
        CB33.IsChecked = IsAdvAll.IsChecked
        CB34.IsChecked = IsAdvAll.IsChecked
        CB35.IsChecked = IsAdvAll.IsChecked
        CB36.IsChecked = IsAdvAll.IsChecked
        CB37.IsChecked = IsAdvAll.IsChecked
        CB38.IsChecked = IsAdvAll.IsChecked
        CB39.IsChecked = IsAdvAll.IsChecked
    End Sub
End Class
