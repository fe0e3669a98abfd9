' Edits the property record of one template, where TempType picks the table: 1 uses SYS_TEMPLATE,
' 2 uses SYS_TEMPLATE_OLAP and 3 uses SYS_TEMPLATE_CHART. The row is chosen by the RID held in
' W.Tag. On Loaded, one batched query returns the template row, the group list and the design-user
' list. The row fills the controls, then BuildingGroup and BuildingUser fill the group combo and
' the user checklist, using the GID and TUID captured from the row. OK_Click validates the
' entries, rejects duplicate numbers or names, rebuilds TUID from the ticked users and writes the
' fields back with an UPDATE. Icon and background images are held as byte arrays in the Tag of
' TempIco and TempBack, Source only displays them, and several buttons push the current icon,
' background or frame color onto many templates at once.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildProperty
    Inherits UserControl
    Public W As C1.WPF.C1Window
    Public EnterPropety As Boolean
    ''' <summary>
    ''' Selects which table and which tabs the control works with: 1, 2 or 3. With any other value,
    ''' Loaded fills nothing, and OK_Click runs its checks but writes nothing. Must be set before
    ''' the control is loaded.
    ''' </summary>
    Public TempType As Integer
    ''' <summary>
    ''' GID holds the group id of the loaded template row; BuildingGroup selects the combo item that
    ''' matches it, and B_GB uses it as the group filter. TUID holds the template's user UUIDs as a
    ''' comma-separated list such as 'u1,u2,', read from the UUID column and rebuilt in OK_Click.
    ''' </summary>
    Dim GID, TUID As String
    Dim UserList As DataTable
    ''' <summary>
    ''' Result sets of the batched load query, in statement order: 0 is the template row, 1 the
    ''' groups, 2 the design users. BuildingGroup and BuildingUser read indices 1 and 2, so the
    ''' order of the SELECTs in the load SQL must stay as it is.
    ''' </summary>
    Dim Ds As DataTableCollection
    ''' <summary>
    ''' Reads the template selected by W.Tag into the form, with one branch per TempType. Each
    ''' branch sets tab visibility, runs the batched query, fills the controls, and then builds the
    ''' group combo and the user list.
    ''' </summary>
    Private Sub ChildProperty_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The handler detaches itself on its first run. WPF raises Loaded again when a control is
        ' re-added to a visual tree, and a second run would append duplicate groups and users to
        ' T_Group and ULBox.
        RemoveHandler Me.Loaded, AddressOf ChildProperty_Loaded
        Try
            ' VerID 1, 2 and 4 hide the FRL, left-tab, output-button and output-password controls
            ' and tab TI6. VerID 3 shows them and unlocks the DLL and class fields. Any other
            ' value leaves these controls as the XAML sets them.
            If VerID = 1 Or VerID = 2 Or VerID = 4 Then
                Me.IsFRL.Visibility = Windows.Visibility.Hidden
                Me.TI6.Visibility = Windows.Visibility.Hidden
                Me.IsLeftTab.Visibility = Windows.Visibility.Hidden
                Me.ISOutButton.Visibility = Windows.Visibility.Hidden
                Me.B_OutPass.Visibility = Windows.Visibility.Hidden
                Me.T_OutPass.Visibility = Windows.Visibility.Hidden
            ElseIf VerID = 3 Then
                Me.IsFRL.Visibility = Windows.Visibility.Visible
                Me.IsLeftTab.Visibility = Windows.Visibility.Visible
                Me.ISOutButton.Visibility = Windows.Visibility.Visible
                Me.IsPrintVerify.Visibility = Windows.Visibility.Visible
                Me.B_OutPass.Visibility = Windows.Visibility.Visible
                Me.T_OutPass.Visibility = Windows.Visibility.Visible
                Me.TI6.Visibility = Windows.Visibility.Visible
                Me.T_DllName.IsEnabled = True
                Me.T_ClassName.IsEnabled = True
            End If
            ' TempType 1 shows ECS1, hides TI7 and TI8 (the tabs that TempType 2 shows) and opens
            ' on TI1.
            If TempType = 1 Then
                Me.TI7.Visibility = Windows.Visibility.Hidden
                Me.TI8.Visibility = Windows.Visibility.Hidden
                Me.ECS1.Visibility = Windows.Visibility.Visible
                Me.TI1.IsSelected = True
                ' Three statements go out in one batch, and their results come back in the same
                ' order as Ds(0), Ds(1) and Ds(2). Groups with PID '-2' are left out, and users
                ' are limited to ISDESIGN '1' in SEQ order. The constant '0' column named 选择 comes
                ' back with each user row but BuildingUser does not read it.
                SQL = "SELECT GID,TEMPLATENUMBER,TEMPLATENAME,ISENABLE,ISQUERY,ISGRIDLINE,ISHEADING,ISSHEET,ISHSCROLLBAR,ISVSCROLLBAR,ISZERO,ISPROTECT,ISSUPER,ISHIDESAVE,ISHIDEPRINT,ISHIDEOUT,ISHIDEPIC,ISHIDEIR,ISHIDEIRS,ISHIDEDR,ISFC,WINDOWW,WINDOWH,ISHIDEFIND,ISHIDEUPLOAD,ISMAXWINDOW,ISHIDESUBMIT,ISHIDEBACK,ICO,ISHIDETOOL,ADDNAME,SELCOLOR,ISERRMSG,BACKIMG,BACKOPA,BACKFILL,ISPOP,UUID,DLLFILE,CLASSNAME,FRL,ISHIDECAMERA,ISCLOSEMSG,ISHIDEADDUSER,ISHIDEADDDATE,ISHIDEALTERUSER,ISHIDEALTERDATE,TITLECOLOR,CLOSETIPS,ISLEFTTAB,ISAPP,ISHIDESAVENEW,ISSAVEMSG,TIPS,OUTPUTSET,ISOOBEP,ISHIDEPROG,ISAPPSUPER,BATCHID,ISHIDEPREVIEW,ISWINDOWMAX,ISPRINTVERIFY,ISCLOSESAVE,ISENTERTAB,ISPOSITIONRECOVERY,ISHYNOTMSG" _
                & " FROM SYS_TEMPLATE WHERE RID=@RID;"
                SQL &= "SELECT GID,GROUPNAME FROM SYS_GROUP WHERE PID<>'-2' ORDER BY GROUPNUMBER;"
                SQL &= "SELECT '0' AS 选择,USERNAME,UUID FROM SYS_USER WHERE ISDESIGN='1' ORDER BY SEQ"
                ' The parameter list is cleared explicitly before @RID is added, so a parameter
                ' left on CmdB by an earlier call cannot bind into this batch.
                ClearCmdB()
                CmdB.CommandText = SQL
                CmdB.CommandType = DbCommandType.Text
                ' Reader mode returns every result set of the batch in ReaderDataSet, which is
                ' read below; the saves in OK_Click switch CmdB to NonQuery instead.
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                Dim Val As DbCommandExecuteResult = CmdB.Execute()
                ' An empty ErrMsg means the batch ran. Otherwise the message is shown with code
                ' E4067 and the window is closed without filling the form.
                If Val.ErrMsg = "" Then
                    Ds = Val.ReaderDataSet
                    ' GID and TUID must be captured before BuildingGroup and BuildingUser run,
                    ' because those two use them to pick the selected group and to tick users.
                    GID = Ds(0).Rows(0).Item("GID").ToString
                    Me.T_Number.Text = Ds(0).Rows(0).Item("TEMPLATENUMBER").ToString
                    Me.T_Name.Text = Ds(0).Rows(0).Item("TEMPLATENAME").ToString
                    ' Each flag column is converted on assignment; a NULL (Nothing) leaves the
                    ' box neither checked nor unchecked.
                    Me.ISENABLE.IsChecked = Ds(0).Rows(0).Item("ISENABLE")
                    Me.IsQuery.IsChecked = Ds(0).Rows(0).Item("ISQUERY")
                    Me.IsGridline.IsChecked = Ds(0).Rows(0).Item("ISGRIDLINE")
                    Me.IsHeading.IsChecked = Ds(0).Rows(0).Item("ISHEADING")
                    Me.IsSheet.IsChecked = Ds(0).Rows(0).Item("ISSHEET")
                    Me.IsHScrollBar.IsChecked = Ds(0).Rows(0).Item("ISHSCROLLBAR")
                    Me.IsVScrollBar.IsChecked = Ds(0).Rows(0).Item("ISVSCROLLBAR")
                    Me.IsZero.IsChecked = Ds(0).Rows(0).Item("ISZERO")
                    Me.IsProtect.IsChecked = Ds(0).Rows(0).Item("ISPROTECT")
                    Me.IsSuper.IsChecked = Ds(0).Rows(0).Item("ISSUPER")
                    Me.IsHideSave.IsChecked = Ds(0).Rows(0).Item("ISHIDESAVE")
                    Me.IsHidePrint.IsChecked = Ds(0).Rows(0).Item("ISHIDEPRINT")
                    Me.IsHidePreview.IsChecked = Ds(0).Rows(0).Item("ISHIDEPREVIEW")
                    Me.IsHideOut.IsChecked = Ds(0).Rows(0).Item("ISHIDEOUT")
                    Me.IsHidePic.IsChecked = Ds(0).Rows(0).Item("ISHIDEPIC")
                    Me.IsHideInsertRow.IsChecked = Ds(0).Rows(0).Item("ISHIDEIR")
                    Me.IsHideInsertRows.IsChecked = Ds(0).Rows(0).Item("ISHIDEIRS")
                    Me.IsHideDelRow.IsChecked = Ds(0).Rows(0).Item("ISHIDEDR")
                    Me.IsHideFind.IsChecked = Ds(0).Rows(0).Item("ISHIDEFIND")
                    Me.IsHideUpload.IsChecked = Ds(0).Rows(0).Item("ISHIDEUPLOAD")
                    Me.IsMaxWindow.IsChecked = Ds(0).Rows(0).Item("ISMAXWINDOW")
                    Me.IsWindowMax.IsChecked = Ds(0).Rows(0).Item("ISWINDOWMAX")
                    Me.IsHideSubmit.IsChecked = Ds(0).Rows(0).Item("ISHIDESUBMIT")
                    Me.IsHideBack.IsChecked = Ds(0).Rows(0).Item("ISHIDEBACK")
                    Me.IsHideTool.IsChecked = Ds(0).Rows(0).Item("ISHIDETOOL")
                    Me.IsFC.IsChecked = Ds(0).Rows(0).Item("ISFC")
                    Me.IsPop.IsChecked = Ds(0).Rows(0).Item("ISPOP")
                    ' The size values set here feed the IsHideTool rule further down, so they must
                    ' be loaded before that check runs.
                    Me.T_W.Value = Ds(0).Rows(0).Item("WINDOWW")
                    Me.T_H.Value = Ds(0).Rows(0).Item("WINDOWH")
                    Me.T_Opacity.Value = Ds(0).Rows(0).Item("BACKOPA")
                    ' BACKFILL is stored as the combo's SelectedIndex and saved the same way.
                    ' Reordering the items of T_BackFill would change the meaning of every stored
                    ' value.
                    Me.T_BackFill.SelectedIndex = Ds(0).Rows(0).Item("BACKFILL")
                    Me.IsErrMsg.IsChecked = Ds(0).Rows(0).Item("ISERRMSG")
                    Me.T_AddName.Text = Ds(0).Rows(0).Item("ADDNAME")
                    Me.IsFRL.IsChecked = Ds(0).Rows(0).Item("FRL")
                    Me.IsHideCamera.IsChecked = Ds(0).Rows(0).Item("ISHIDECAMERA")
                    Me.IsCloseMsg.IsChecked = Ds(0).Rows(0).Item("ISCLOSEMSG")
                    Me.ISHIDEADDUSER.IsChecked = Ds(0).Rows(0).Item("ISHIDEADDUSER")
                    Me.ISHIDEADDDATE.IsChecked = Ds(0).Rows(0).Item("ISHIDEADDDATE")
                    Me.ISHIDEALTERUSER.IsChecked = Ds(0).Rows(0).Item("ISHIDEALTERUSER")
                    Me.ISHIDEALTERDATE.IsChecked = Ds(0).Rows(0).Item("ISHIDEALTERDATE")
                    Me.T_CloseTips.Text = Ds(0).Rows(0).Item("CLOSETIPS").ToString
                    Me.IsLeftTab.IsChecked = Ds(0).Rows(0).Item("ISLEFTTAB")
                    Me.IsHideSaveNew.IsChecked = Ds(0).Rows(0).Item("ISHIDESAVENEW")
                    Me.IsSaveMsg.IsChecked = Ds(0).Rows(0).Item("ISSAVEMSG")
                    Me.IsOOBEP.IsChecked = Ds(0).Rows(0).Item("ISOOBEP")
                    Me.IsHideProgress.IsChecked = Ds(0).Rows(0).Item("ISHIDEPROG")
                    Me.IsAppSuper.IsChecked = Ds(0).Rows(0).Item("ISAPPSUPER")
                    Me.T_TIPS.Text = Ds(0).Rows(0).Item("TIPS")
                    Me.T_OutputID.Text = Ds(0).Rows(0).Item("BATCHID")
                    ' ISAPP is an integer level that SetAPPSel maps to one radio button; values
                    ' other than 1 to 4 select IsAPP0.
                    SetAPPSel(Ds(0).Rows(0).Item("ISAPP"))
                    Me.IsPrintVerify.IsChecked = Ds(0).Rows(0).Item("ISPRINTVERIFY")
                    Me.IsCloseSave.IsChecked = Ds(0).Rows(0).Item("ISCLOSESAVE")
                    Me.IsEnterTab.IsChecked = Ds(0).Rows(0).Item("ISENTERTAB")
                    Me.IsPositionRecovery.IsChecked = Ds(0).Rows(0).Item("ISPOSITIONRECOVERY")
                    Me.IsHyNotMsg.IsChecked = Ds(0).Rows(0).Item("ISHYNOTMSG")
                    ' OUTPUTSET holds seven 0/1 export flags followed by an optional password,
                    ' written by OK_Click, for example '1,0,1,1,0,0,1,pw'. Limiting Split to 8
                    ' parts keeps any commas in the password inside Msg(7): '0,0,0,0,0,0,0,a,b'
                    ' gives Msg(7) = 'a,b'. With fewer than eight parts, no export box is changed.
                    Dim Msg() As String = Split(Ds(0).Rows(0).Item("OUTPUTSET"), ",", 8)
                    If Msg.Length = 8 Then
                        ' Only '1' ticks a box. '0' does not untick it; the box keeps the state it
                        ' already has.
                        If Msg(0) = "1" Then Me.ISOutLine.IsChecked = True
                        If Msg(1) = "1" Then Me.ISOutHeading.IsChecked = True
                        If Msg(2) = "1" Then Me.ISOutZero.IsChecked = True
                        If Msg(3) = "1" Then Me.ISOutSheet.IsChecked = True
                        If Msg(4) = "1" Then Me.ISOutScrollbar.IsChecked = True
                        If Msg(5) = "1" Then Me.ISOutButton.IsChecked = True
                        If Msg(6) = "1" Then Me.ISOutFormula.IsChecked = True
                        ' When no password was saved, the string ends in a comma, so Msg(7) is
                        ' empty and the password box is left as it is.
                        If Msg(7) <> "" Then Me.T_OutPass.Password = Msg(7)
                    End If
                    If Ds(0).Rows(0)("DLLFILE") IsNot Nothing Then Me.T_DllName.Text = Ds(0).Rows(0)("DLLFILE")
                    If Ds(0).Rows(0)("CLASSNAME") IsNot Nothing Then Me.T_ClassName.Text = Ds(0).Rows(0)("CLASSNAME")
                    ' The stored comma list of user UUIDs; BuildingUser ticks each listed user
                    ' whose UUID it finds in this string.
                    Me.TUID = Ds(0).Rows(0)("UUID")
                    ' When no custom icon is set, OK_Click stores a one-byte array, so only arrays
                    ' longer than one byte are decoded. For that placeholder, TempIco keeps its
                    ' current Source and its Tag is not set, so the next save writes the
                    ' placeholder again.
                    If Ds(0).Rows(0)("ICO") IsNot Nothing AndAlso Not IsDBNull(Ds(0).Rows(0)("ICO")) Then
                        Dim Bit As New Windows.Media.Imaging.BitmapImage
                        Dim BV() As Byte = Ds(0).Rows(0)("ICO")
                        If BV.Length > 1 Then
                            Bit.BeginInit()
                            Bit.StreamSource = New IO.MemoryStream(BV)
                            Bit.EndInit()
                            Me.TempIco.Source = Bit
                            ' Tag keeps the raw bytes that OK_Click and the apply buttons write
                            ' back unchanged; the BitmapImage is used only for display.
                            Me.TempIco.Tag = Ds(0).Rows(0)("ICO")
                        End If

                    End If
                    ' The background image follows the same rule as the icon: DBNull and the
                    ' one-byte placeholder leave TempBack untouched.
                    If Ds(0).Rows(0)("BACKIMG") IsNot Nothing AndAlso Not IsDBNull(Ds(0).Rows(0)("BACKIMG")) Then
                        Dim Bit As New Windows.Media.Imaging.BitmapImage
                        Dim BV() As Byte = Ds(0).Rows(0)("BACKIMG")
                        If BV.Length > 1 Then
                            Bit.BeginInit()
                            Bit.StreamSource = New IO.MemoryStream(BV)
                            Bit.EndInit()
                            Me.TempBack.Source = Bit
                            Me.TempBack.Tag = Ds(0).Rows(0)("BACKIMG")
                        End If

                    End If
                    ' SELCOLOR is stored as decimal 'A,R,G,B'. For example, '255,0,128,255' gives
                    ' alpha 255, red 0, green 128 and blue 255, with each string part converted to
                    ' a byte for FromArgb. The empty string saved when IsColor is unticked splits
                    ' into one element, so no color is applied and IsColor is not ticked.
                    If Ds(0).Rows(0)("SELCOLOR") IsNot Nothing AndAlso Not IsDBNull(Ds(0).Rows(0)("SELCOLOR")) Then
                        Dim T() As String = Split(Ds(0).Rows(0)("SELCOLOR").ToString, ",")
                        If T.Length > 1 Then
                            Me.T_ForeColor.SelectedColor = Windows.Media.Color.FromArgb(T(0), T(1), T(2), T(3))
                            Me.IsColor.IsChecked = True
                        End If
                    End If
                    ' TITLECOLOR uses the same A,R,G,B format but has no enabling check box;
                    ' OK_Click writes the picker's current color each time for TempType 1 and 3.
                    If Ds(0).Rows(0)("TITLECOLOR") IsNot Nothing AndAlso Not IsDBNull(Ds(0).Rows(0)("TITLECOLOR")) Then
                        Dim T() As String = Split(Ds(0).Rows(0)("TITLECOLOR").ToString, ",")
                        If T.Length > 1 Then Me.T_TitleColor.SelectedColor = Windows.Media.Color.FromArgb(T(0), T(1), T(2), T(3))
                    End If
                    ' IsHideTool is enabled when IsSuper is ticked or when either window size is
                    ' nonzero. Otherwise it is disabled and cleared, so width 0, height 0 and
                    ' IsSuper unticked loads it unticked and locked. IsPop_Click and IsSuper_Click
                    ' apply the same rule again.
                    If Me.IsSuper.IsChecked Or Me.T_H.Value <> 0 Or Me.T_W.Value <> 0 Then
                        Me.IsHideTool.IsEnabled = True
                    Else
                        Me.IsHideTool.IsEnabled = False
                        Me.IsHideTool.IsChecked = False
                    End If

                    ' Both builders read Ds(1) and Ds(2), so they run while Ds still holds this
                    ' batch and before the template table is released below.
                    BuildingGroup()
                    BuildingUser()
                Else
                    MessageBox.Show(Val.ErrMsg, MsgT3 & "E4067", MessageBoxButton.OK)
                    Me.W.Close()
                End If
                ' Drops the template table once its values are in the controls; the group and user
                ' tables stay reachable through Ds and UserList.
                Ds(0) = Nothing : GC.Collect()
            End If
            ' TempType 2 hides TI1, TI2, TI3, TI6, TI9, TI11 and ECS1, shows TI4, TI5, TI7 and
            ' TI8, and opens on TI7.
            If TempType = 2 Then
                Me.TI1.Visibility = Windows.Visibility.Hidden
                Me.TI2.Visibility = Windows.Visibility.Hidden
                Me.TI3.Visibility = Windows.Visibility.Hidden
                Me.TI6.Visibility = Windows.Visibility.Hidden
                Me.TI9.Visibility = Windows.Visibility.Hidden
                Me.ECS1.Visibility = Windows.Visibility.Hidden
                Me.TI11.Visibility = Windows.Visibility.Hidden
                Me.TI7.Visibility = Windows.Visibility.Visible
                Me.TI8.Visibility = Windows.Visibility.Visible
                Me.TI4.Visibility = Windows.Visibility.Visible
                Me.TI5.Visibility = Windows.Visibility.Visible
                Me.TI7.IsSelected = True
                ClearCmdB()
                ' The OLAP row has its own flag columns. ISPROTECT and ISSUPER go to IsProtectOlap
                ' and IsSuperOlap, not to the TempType 1 boxes, and OK_Click reads them back from
                ' the same OLAP controls.
                SQL = "SELECT GID,TEMPLATENUMBER,TEMPLATENAME,ISENABLE,ISPROTECT,ISSUPER,ICO,UUID,ISHIDESET,ISHIDESTAT,ISHIDECHART,ISHIDEDETAILS,ISHIDECHARTTITLE,ISHIDECHARTLINE,ISHIDERIGHT," _
                & "TIPS,ISAS FROM SYS_TEMPLATE_OLAP WHERE RID=@RID;"
                SQL &= "SELECT GID,GROUPNAME FROM SYS_GROUP WHERE PID<>'-2' ORDER BY GROUPNUMBER;"
                SQL &= "SELECT '0' AS 选择,USERNAME,UUID FROM SYS_USER WHERE ISDESIGN='1' ORDER BY SEQ"
                CmdB.CommandText = SQL
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                Dim Val As DbCommandExecuteResult = CmdB.Execute()
                If Val.ErrMsg = "" Then
                    Ds = Val.ReaderDataSet
                    GID = Ds(0).Rows(0).Item("GID").ToString
                    Me.T_Number.Text = Ds(0).Rows(0).Item("TEMPLATENUMBER").ToString
                    Me.T_Name.Text = Ds(0).Rows(0).Item("TEMPLATENAME").ToString
                    Me.ISENABLE.IsChecked = Ds(0).Rows(0).Item("ISENABLE")
                    Me.IsProtectOlap.IsChecked = Ds(0).Rows(0).Item("ISPROTECT")
                    Me.IsSuperOlap.IsChecked = Ds(0).Rows(0).Item("ISSUPER")

                    Me.IsHideSet.IsChecked = Ds(0).Rows(0).Item("ISHIDESET")
                    Me.IsHideStat.IsChecked = Ds(0).Rows(0).Item("ISHIDESTAT")
                    Me.IsHideChart.IsChecked = Ds(0).Rows(0).Item("ISHIDECHART")
                    Me.IsHideDetails.IsChecked = Ds(0).Rows(0).Item("ISHIDEDETAILS")
                    Me.IsHideChartTitle.IsChecked = Ds(0).Rows(0).Item("ISHIDECHARTTITLE")
                    Me.IsHideChartLine.IsChecked = Ds(0).Rows(0).Item("ISHIDECHARTLINE")
                    Me.IsHideRight.IsChecked = Ds(0).Rows(0).Item("ISHIDERIGHT")
                    Me.T_TIPS.Text = Ds(0).Rows(0).Item("TIPS")
                    Me.IsAdvancedSearch.IsChecked = Ds(0).Rows(0).Item("ISAS")

                    Me.TUID = Ds(0).Rows(0)("UUID")
                    ' The built-in OLAP icon is shown first and is replaced only when ICO holds
                    ' more than one byte. In that case Tag gets the bytes; otherwise Tag is left
                    ' unset and a save writes the placeholder.
                    Me.TempIco.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/IMAGE/OLAPICO.PNG", UriKind.Relative))
                    If Ds(0).Rows(0)("ICO") IsNot Nothing Then
                        Dim Bit As New Windows.Media.Imaging.BitmapImage
                        Dim BV() As Byte = Ds(0).Rows(0)("ICO")
                        If BV.Length > 1 Then
                            Bit.BeginInit()
                            Bit.StreamSource = New IO.MemoryStream(BV)
                            Bit.EndInit()
                            Me.TempIco.Source = Bit
                            Me.TempIco.Tag = Ds(0).Rows(0)("ICO")
                        End If
                    End If
                    BuildingGroup()
                    BuildingUser()
                Else
                    MessageBox.Show(Val.ErrMsg, MsgT3, MessageBoxButton.OK)
                    Me.W.Close()
                End If
                Ds(0) = Nothing : GC.Collect()
            End If
            ' TempType 3 hides TI1, TI2, TI3, TI6, TI9, ECS1 and IsAppSuper and opens on TI4; TI7
            ' and TI8 keep the visibility they already have.
            If TempType = 3 Then
                Me.TI1.Visibility = Windows.Visibility.Hidden
                Me.TI2.Visibility = Windows.Visibility.Hidden
                Me.TI3.Visibility = Windows.Visibility.Hidden
                Me.TI6.Visibility = Windows.Visibility.Hidden
                Me.TI9.Visibility = Windows.Visibility.Hidden
                Me.ECS1.Visibility = Windows.Visibility.Hidden
                Me.IsAppSuper.Visibility = Windows.Visibility.Hidden

                Me.TI4.IsSelected = True
                ClearCmdB()
                ' Chart templates store only number, name, enable flag, title color, icon, users,
                ' app level and tips, so most of the form is unused for this type.
                SQL = "SELECT GID,TEMPLATENUMBER,TEMPLATENAME,ISENABLE,TITLECOLOR,ICO,UUID,ISAPP,TIPS FROM " _
                & "SYS_TEMPLATE_CHART WHERE RID=@RID;"
                SQL &= "SELECT GID,GROUPNAME FROM SYS_GROUP WHERE PID<>'-2' ORDER BY GROUPNUMBER;"
                SQL &= "SELECT '0' AS 选择,USERNAME,UUID FROM SYS_USER WHERE ISDESIGN='1' ORDER BY SEQ"
                CmdB.CommandText = SQL
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                Dim Val As DbCommandExecuteResult = CmdB.Execute()
                If Val.ErrMsg = "" Then
                    Ds = Val.ReaderDataSet
                    GID = Ds(0).Rows(0).Item("GID").ToString
                    Me.T_Number.Text = Ds(0).Rows(0).Item("TEMPLATENUMBER").ToString
                    Me.T_Name.Text = Ds(0).Rows(0).Item("TEMPLATENAME").ToString
                    Me.ISENABLE.IsChecked = Ds(0).Rows(0).Item("ISENABLE")
                    Me.T_TIPS.Text = Ds(0).Rows(0).Item("TIPS")
                    Me.TUID = Ds(0).Rows(0)("UUID")
                    SetAPPSel(Ds(0).Rows(0)("ISAPP"))
                    Me.TempIco.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/image/CHARTICO.PNG", UriKind.Relative))
                    If Ds(0).Rows(0)("ICO") IsNot Nothing Then
                        Dim Bit As New Windows.Media.Imaging.BitmapImage
                        Dim BV() As Byte = Ds(0).Rows(0)("ICO")
                        If BV.Length > 1 Then
                            Bit.BeginInit()
                            Bit.StreamSource = New IO.MemoryStream(BV)
                            Bit.EndInit()
                            Me.TempIco.Source = Bit
                            Me.TempIco.Tag = Ds(0).Rows(0)("ICO")
                        End If
                    End If
                    ' The title color is read in the same A,R,G,B format used for TempType 1.
                    If Ds(0).Rows(0)("TITLECOLOR") IsNot Nothing Then
                        Dim T() As String = Split(Ds(0).Rows(0)("TITLECOLOR").ToString, ",")
                        If T.Length > 1 Then Me.T_TitleColor.SelectedColor = Windows.Media.Color.FromArgb(T(0), T(1), T(2), T(3))
                    End If


                    BuildingGroup()
                    BuildingUser()
                Else
                    MessageBox.Show(Val.ErrMsg, MsgT3, MessageBoxButton.OK)
                    Me.W.Close()
                End If
                Ds(0) = Nothing : GC.Collect()
            End If
        Catch ex As Exception
            ' Any exception while loading is reported here, for example Rows(0) failing when no
            ' row matches the RID. The window stays open with whatever was filled so far.
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub
   
    ''' <summary>
    ''' The checks run in order, and the first one that fails shows a message and returns before any
    ''' database access. Number and name are required, TempType 1 needs an add-button name of one to
    ''' three characters, the literal '新模板' name or '99999999' number is refused, and the DLL and
    ''' class fields must be both empty or both filled.
    ''' </summary>
    Private Sub OK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        If Me.T_Number.Text = "" Then C1.WPF.C1MessageBox.Show("模板编号不能为空！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        If Me.T_Name.Text = "" Then C1.WPF.C1MessageBox.Show("模板名称不能为空！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        ' Len counts characters, so a three-character name passes and a four-character name fails.
        ' The check applies only to TempType 1, the only type whose UPDATE writes ADDNAME.
        If TempType = 1 And (Me.T_AddName.Text = "" Or Len(Me.T_AddName.Text) > 3) Then C1.WPF.C1MessageBox.Show("自定义填报按钮名称不能为空或不能超过3位！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        ' These literal values are treated as the untouched initial template, and the save is
        ' refused until one of them is changed.
        If Me.T_Name.Text = "新模板" Or Me.T_Number.Text = "99999999" Then C1.WPF.C1MessageBox.Show("初始模板编号或名称必须修改，否则不能保存！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        'DLL名称与CLASS名称的判断
        If (Me.T_DllName.Text = "" And Me.T_ClassName.Text <> "") Or (Me.T_DllName.Text <> "" And Me.T_ClassName.Text = "") Then C1.WPF.C1MessageBox.Show("动态库两个名称必须都填写！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        ' Several libraries are separated by '|' and paired by position with class names.
        ' 'A.dll|B.dll' with 'X|Y' gives 2 and 2 and passes, 'A.dll|B.dll' with 'X' fails the
        ' count check, and six library names fail the limit of five.
        If Me.T_DllName.Text <> "" Then
            Dim DLL() As String = Split(Me.T_DllName.Text, "|")
            Dim [Class]() As String = Split(Me.T_ClassName.Text, "|")
            If DLL.Length > 5 Then C1.WPF.C1MessageBox.Show("动态库文件不能超过5个！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
            If DLL.Length <> [Class].Length Then C1.WPF.C1MessageBox.Show("DLL名称与CLASS名称个数不匹配！！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
        End If
        Try
            ClearCmdB()
            ' Looks for a different template (RID not equal) that has the same number or the same
            ' name. Any returned row blocks the save, while excluding the current RID lets a
            ' template be saved under its own unchanged number and name.
            CmdB.CommandText = "SELECT TEMPLATENUMBER,TEMPLATENAME FROM SYS_VIEW_TEMPLATE WHERE (TEMPLATENUMBER=@TEMPLATENUMBER OR TEMPLATENAME=@TEMPLATENAME) AND RID<>@RID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@TEMPLATENUMBER", Me.T_Number.Text)
            CmdB.Parameters.AddWithValue("@TEMPLATENAME", Me.T_Name.Text)
            CmdB.Parameters.AddWithValue("@RID", W.Tag)
            Dim Val As DbCommandExecuteResult = CmdB.Execute()
            If Val.ErrMsg = "" Then
                If Val.ReaderResult.Rows.Count > 0 Then C1.WPF.C1MessageBox.Show("模板编号或模板名称已经存在，请修改！", MsgT2, , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
            Else
                ' If the duplicate check itself fails, the error is shown and the window closes
                ' without saving.
                C1.WPF.C1MessageBox.Show(Val.ErrMsg, "提示！")
                Me.W.Close()
                Exit Sub
            End If
            '处理所选用户
            Me.TUID = ""
            ' TUID is rebuilt from the ULBox check boxes that BuildingUser added, each carrying
            ' its UUID in Tag. Each ticked box adds 'uuid,', so two ticked users give 'u1,u2,'.
            Dim Count As Integer = Me.ULBox.Items.Count
            For I As Integer = 1 To Count
                Dim CB As New CheckBox
                CB = Me.ULBox.Items(I - 1)
                If CB.IsChecked Then Me.TUID &= CB.Tag & ","
            Next I
            ' With nobody ticked, TUID is set to UUID instead of an empty list.
            If Me.TUID = "" Then Me.TUID = UUID
            ' The limit applies to the joined string, trailing commas included. A list longer than
            ' 255 characters blocks the save before any UPDATE runs.
            If Me.TUID.Length > 255 Then C1.WPF.C1MessageBox.Show("模板设计权限，不能分配过多人员！", "提示！", , C1.WPF.C1MessageBoxIcon.Exclamation) : Exit Sub
            ' Each TempType writes its own table, and @RID from W.Tag targets the same row that
            ' the Loaded handler read.
            If TempType = 1 Then
                ClearCmdB()
                ' Each @name in this text needs a matching AddWithValue below, and a column added
                ' to the load query needs both a SET entry here and a parameter to be saved. Note
                ' that BACKIMG is bound through the parameter named @TEMPBACK.
                CmdB.CommandText = "UPDATE SYS_TEMPLATE SET TEMPLATENUMBER=@TEMPLATENUMBER,TEMPLATENAME=@TEMPLATENAME,ISENABLE=@ISENABLE,GID=@GID,ISQUERY=@ISQUERY,ISGRIDLINE=@ISGRIDLINE,ISHEADING=@ISHEADING,ISSHEET=@ISSHEET,ISHSCROLLBAR=@ISHSCROLLBAR,ISVSCROLLBAR=@ISVSCROLLBAR,ISZERO=@ISZERO,ISPROTECT=@ISPROTECT,ISSUPER=@ISSUPER,ISHIDESAVE=@ISHIDESAVE,ISHIDEPRINT=@ISHIDEPRINT,ISHIDEOUT=@ISHIDEOUT,ISHIDEPIC=@ISHIDEPIC,ISHIDEIR=@ISHIDEIR,ISHIDEIRS=@ISHIDEIRS,ISHIDEDR=@ISHIDEDR,ISFC=@ISFC,WINDOWW=@WINDOWW,WINDOWH=@WINDOWH,ISHIDEFIND=@ISHIDEFIND,ISHIDEUPLOAD=@ISHIDEUPLOAD,ISMAXWINDOW=@ISMAXWINDOW,ISHIDESUBMIT=@ISHIDESUBMIT,ISHIDEBACK=@ISHIDEBACK,ICO=@ICO,ISHIDETOOL=@ISHIDETOOL,ADDNAME=@ADDNAME, SELCOLOR=@SELCOLOR,ISERRMSG=@ISERRMSG,BACKIMG=@TEMPBACK,BACKOPA=@BACKOPA,BACKFILL=@BACKFILL,ISPOP=@ISPOP,UUID=@UUID,DLLFILE=@DLLFILE,CLASSNAME=@CLASSNAME,FRL=@FRL,ISHIDECAMERA=@ISHIDECAMERA,ISCLOSEMSG=@ISCLOSEMSG,ISHIDEADDUSER=@ISHIDEADDUSER,ISHIDEADDDATE=@ISHIDEADDDATE,ISHIDEALTERUSER=@ISHIDEALTERUSER,ISHIDEALTERDATE=@ISHIDEALTERDATE,TITLECOLOR=@TITLECOLOR,CLOSETIPS=@CLOSETIPS,ISLEFTTAB=@ISLEFTTAB,ISAPP=@ISAPP,ISHIDESAVENEW=@ISHIDESAVENEW,ISSAVEMSG=@ISSAVEMSG,TIPS=@TIPS,OUTPUTSET=@OUTPUTSET,ISOOBEP=@ISOOBEP,ISHIDEPROG=@ISHIDEPROG,ISAPPSUPER=@ISAPPSUPER,BATCHID=@BATCHID,ISHIDEPREVIEW=@ISHIDEPREVIEW,ISWINDOWMAX=@ISWINDOWMAX,ISPRINTVERIFY=@ISPRINTVERIFY,ISCLOSESAVE=@ISCLOSESAVE,ISENTERTAB=@ISENTERTAB,ISPOSITIONRECOVERY=@ISPOSITIONRECOVERY,ISHYNOTMSG=@ISHYNOTMSG" & " WHERE RID=@RID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                CmdB.Parameters.AddWithValue("@TEMPLATENUMBER", Me.T_Number.Text)
                CmdB.Parameters.AddWithValue("@TEMPLATENAME", Me.T_Name.Text)
                ' The selected item is a C1ComboBoxItem built by BuildingGroup, and its Tag
                ' carries the group GID. With nothing selected this line throws, and the Catch at
                ' the end reports the error without saving.
                CmdB.Parameters.AddWithValue("@GID", Me.T_Group.SelectedItem.Tag)
                ' IsChecked is a nullable Boolean in WPF and is passed as it is, so an
                ' indeterminate box reaches the database as a null value.
                CmdB.Parameters.AddWithValue("@ISENABLE", Me.ISENABLE.IsChecked)
                CmdB.Parameters.AddWithValue("@ISQUERY", Me.IsQuery.IsChecked)
                CmdB.Parameters.AddWithValue("@ISFC", Me.IsFC.IsChecked)
                CmdB.Parameters.AddWithValue("@ISGRIDLINE", Me.IsGridline.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHEADING", Me.IsHeading.IsChecked)
                CmdB.Parameters.AddWithValue("@ISSHEET", Me.IsSheet.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHSCROLLBAR", Me.IsHScrollBar.IsChecked)
                CmdB.Parameters.AddWithValue("@ISVSCROLLBAR", Me.IsVScrollBar.IsChecked)
                CmdB.Parameters.AddWithValue("@ISZERO", Me.IsZero.IsChecked)
                CmdB.Parameters.AddWithValue("@ISPROTECT", Me.IsProtect.IsChecked)
                CmdB.Parameters.AddWithValue("@ISSUPER", Me.IsSuper.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDESAVE", Me.IsHideSave.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEPRINT", Me.IsHidePrint.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEPREVIEW", Me.IsHidePreview.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEOUT", Me.IsHideOut.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEPIC", Me.IsHidePic.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEIR", Me.IsHideInsertRow.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEIRS", Me.IsHideInsertRows.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEDR", Me.IsHideDelRow.IsChecked)
                CmdB.Parameters.AddWithValue("@ISPOP", Me.IsPop.IsChecked)
                CmdB.Parameters.AddWithValue("@WINDOWW", Me.T_W.Value)
                CmdB.Parameters.AddWithValue("@WINDOWH", Me.T_H.Value)
                CmdB.Parameters.AddWithValue("@ISHIDEFIND", Me.IsHideFind.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEUPLOAD", Me.IsHideUpload.IsChecked)
                CmdB.Parameters.AddWithValue("@ISMAXWINDOW", Me.IsMaxWindow.IsChecked)
                CmdB.Parameters.AddWithValue("@ISWINDOWMAX", Me.IsWindowMax.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDESUBMIT", Me.IsHideSubmit.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEBACK", Me.IsHideBack.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDETOOL", Me.IsHideTool.IsChecked)
                CmdB.Parameters.AddWithValue("@ISERRMSG", Me.IsErrMsg.IsChecked)
                CmdB.Parameters.AddWithValue("@BACKOPA", Me.T_Opacity.Value)
                CmdB.Parameters.AddWithValue("@BACKFILL", Me.T_BackFill.SelectedIndex)
                CmdB.Parameters.AddWithValue("@ADDNAME", Me.T_AddName.Text)
                CmdB.Parameters.AddWithValue("@UUID", Me.TUID)
                CmdB.Parameters.AddWithValue("@DLLFILE", Me.T_DllName.Text)
                CmdB.Parameters.AddWithValue("@CLASSNAME", Me.T_ClassName.Text)
                CmdB.Parameters.AddWithValue("@FRL", Me.IsFRL.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDECAMERA", Me.IsHideCamera.IsChecked)
                CmdB.Parameters.AddWithValue("@ISCLOSEMSG", Me.IsCloseMsg.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEADDUSER", Me.ISHIDEADDUSER.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEADDDATE", Me.ISHIDEADDDATE.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEALTERUSER", Me.ISHIDEALTERUSER.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEALTERDATE", Me.ISHIDEALTERDATE.IsChecked)
                CmdB.Parameters.AddWithValue("@CLOSETIPS", Me.T_CloseTips.Text)
                CmdB.Parameters.AddWithValue("@ISLEFTTAB", Me.IsLeftTab.IsChecked)
                CmdB.Parameters.AddWithValue("@ISAPP", GetAPPSel())
                CmdB.Parameters.AddWithValue("@ISHIDESAVENEW", Me.IsHideSaveNew.IsChecked)
                CmdB.Parameters.AddWithValue("@ISSAVEMSG", Me.IsSaveMsg.IsChecked)
                CmdB.Parameters.AddWithValue("@TIPS", Me.T_TIPS.Text)
                CmdB.Parameters.AddWithValue("@ISOOBEP", Me.IsOOBEP.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEPROG", Me.IsHideProgress.IsChecked)
                CmdB.Parameters.AddWithValue("@ISAPPSUPER", Me.IsAppSuper.IsChecked)
                CmdB.Parameters.AddWithValue("@BATCHID", Me.T_OutputID.Text)
                CmdB.Parameters.AddWithValue("@ISPRINTVERIFY", Me.IsPrintVerify.IsChecked)
                CmdB.Parameters.AddWithValue("@ISCLOSESAVE", Me.IsCloseSave.IsChecked)
                CmdB.Parameters.AddWithValue("@ISENTERTAB", Me.IsEnterTab.IsChecked)
                CmdB.Parameters.AddWithValue("@ISPOSITIONRECOVERY", Me.IsPositionRecovery.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHYNOTMSG", Me.IsHyNotMsg.IsChecked)
                ' OUTPUTSET is rebuilt as seven '1,' or '0,' entries plus the password, the
                ' inverse of the Split in the Loaded handler. With only ISOutLine and ISOutFormula
                ' ticked and no password, it becomes '1,0,0,0,0,0,1,'.
                Dim OutSet As String
                If Me.ISOutLine.IsChecked Then OutSet = "1," Else OutSet = "0,"
                If Me.ISOutHeading.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.ISOutZero.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.ISOutSheet.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.ISOutScrollbar.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.ISOutButton.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.ISOutFormula.IsChecked Then OutSet &= "1," Else OutSet &= "0,"
                If Me.T_OutPass.Password = "" Then OutSet &= "" Else OutSet &= Me.T_OutPass.Password
                CmdB.Parameters.AddWithValue("@OUTPUTSET", OutSet)

                ' No custom icon is stored as a one-element byte array (New Byte(0) has upper
                ' bound 0). The Loaded handler skips it because it decodes only arrays longer than
                ' one byte.
                If Me.TempIco.Tag Is Nothing Then
                    CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
                Else
                    CmdB.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                End If
                If Me.TempBack.Tag Is Nothing Then
                    CmdB.Parameters.AddWithValue("@TEMPBACK", New Byte(0) {})
                Else
                    CmdB.Parameters.AddWithValue("@TEMPBACK", Me.TempBack.Tag)
                End If
                ' With IsColor unticked, an empty string is saved, which the Loaded handler reads
                ' back as no frame color.
                If Me.IsColor.IsChecked Then
                    CmdB.Parameters.AddWithValue("@SELCOLOR", Me.T_ForeColor.SelectedColor.A.ToString & "," & Me.T_ForeColor.SelectedColor.R.ToString & "," & Me.T_ForeColor.SelectedColor.G.ToString & "," & Me.T_ForeColor.SelectedColor.B.ToString)
                Else
                    CmdB.Parameters.AddWithValue("@SELCOLOR", "")
                End If
                ' Written from the picker every time, in A,R,G,B order, whether or not a title
                ' color was ever loaded.
                CmdB.Parameters.AddWithValue("@TITLECOLOR", Me.T_TitleColor.SelectedColor.A.ToString & "," & Me.T_TitleColor.SelectedColor.R.ToString & "," & Me.T_TitleColor.SelectedColor.G.ToString & "," & Me.T_TitleColor.SelectedColor.B.ToString)
                ' NonQuery mode is set only after all parameters are bound; an empty ErrMsg in the
                ' result marks success.
                CmdB.ExecuteType = DbExecuteType.NonQuery
                Dim Val2 As DbCommandExecuteResult = CmdB.Execute()
                ' After this row is saved with FRL ticked, every other SYS_TEMPLATE row gets FRL
                ' '0', leaving this row as the one that holds it. The result of that second update
                ' is not examined, and the window closes either way.
                If Val2.ErrMsg = "" Then
                    If Me.IsFRL.IsChecked Then
                        ClearCmdB()
                        CmdB.CommandText = "UPDATE SYS_TEMPLATE SET FRL='0' WHERE RID<>@RID"
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.NonQuery
                        CmdB.Parameters.Clear()
                        CmdB.Parameters.AddWithValue("@RID", W.Tag)
                        CmdB.Execute()
                    End If
                    Me.W.Close()
                Else
                    ' When the save fails, the window stays open so the entries can be corrected
                    ' and saved again.
                    C1.WPF.C1MessageBox.Show(Val2.ErrMsg, MsgT3)
                End If
            ElseIf TempType = 2 Then
                ClearCmdB()
                ' The OLAP update writes the OLAP check boxes and shares number, name, enable
                ' flag, group, tips, users and icon with the other types.
                CmdB.CommandText = "UPDATE SYS_TEMPLATE_OLAP SET TEMPLATENUMBER=@TEMPLATENUMBER,TEMPLATENAME=@TEMPLATENAME,ISENABLE=@ISENABLE,GID=@GID,ISPROTECT=@ISPROTECT,ISSUPER=@ISSUPER,ISHIDESET=@ISHIDESET,ISHIDESTAT=@ISHIDESTAT,ISHIDECHART=@ISHIDECHART,ISHIDEDETAILS=@ISHIDEDETAILS,ISHIDECHARTTITLE=@ISHIDECHARTTITLE,ISHIDECHARTLINE=@ISHIDECHARTLINE," _
                & "ISHIDERIGHT=@ISHIDERIGHT,ICO=@ICO,UUID=@UUID,TIPS=@TIPS,ISAS=@ISAS WHERE RID=@RID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                CmdB.Parameters.AddWithValue("@TEMPLATENUMBER", Me.T_Number.Text)
                CmdB.Parameters.AddWithValue("@TEMPLATENAME", Me.T_Name.Text)
                CmdB.Parameters.AddWithValue("@GID", Me.T_Group.SelectedItem.Tag)
                CmdB.Parameters.AddWithValue("@ISENABLE", Me.ISENABLE.IsChecked)
                CmdB.Parameters.AddWithValue("@ISPROTECT", Me.IsProtectOlap.IsChecked)
                CmdB.Parameters.AddWithValue("@ISSUPER", Me.IsSuperOlap.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDESET", Me.IsHideSet.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDESTAT", Me.IsHideStat.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDECHART", Me.IsHideChart.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDEDETAILS", Me.IsHideDetails.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDECHARTTITLE", Me.IsHideChartTitle.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDECHARTLINE", Me.IsHideChartLine.IsChecked)
                CmdB.Parameters.AddWithValue("@ISHIDERIGHT", Me.IsHideRight.IsChecked)
                CmdB.Parameters.AddWithValue("@TIPS", Me.T_TIPS.Text)
                CmdB.Parameters.AddWithValue("@ISAS", Me.IsAdvancedSearch.IsChecked)
                CmdB.Parameters.AddWithValue("@UUID", Me.TUID)
                If Me.TempIco.Tag Is Nothing Then
                    CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
                Else
                    CmdB.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                End If
                CmdB.ExecuteType = DbExecuteType.NonQuery
                Dim Val2 As DbCommandExecuteResult = CmdB.Execute()
                ' Success closes the window; failure shows the error and keeps the form open.
                If Val2.ErrMsg = "" Then Me.W.Close() Else C1.WPF.C1MessageBox.Show(Val2.ErrMsg, MsgT3)
            ElseIf TempType = 3 Then
                ClearCmdB()
                ' Chart templates take the app level from GetAPPSel and the title color from the
                ' picker, in the same way as TempType 1.
                CmdB.CommandText = "UPDATE SYS_TEMPLATE_CHART SET TEMPLATENUMBER=@TEMPLATENUMBER,TEMPLATENAME=@TEMPLATENAME,ISENABLE=@ISENABLE,GID=@GID," _
                & "TITLECOLOR=@TITLECOLOR,ICO=@ICO,UUID=@UUID,ISAPP=@ISAPP,TIPS=@TIPS WHERE RID=@RID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@RID", W.Tag)
                CmdB.Parameters.AddWithValue("@TEMPLATENUMBER", Me.T_Number.Text)
                CmdB.Parameters.AddWithValue("@TEMPLATENAME", Me.T_Name.Text)
                CmdB.Parameters.AddWithValue("@GID", Me.T_Group.SelectedItem.Tag)
                CmdB.Parameters.AddWithValue("@ISENABLE", Me.ISENABLE.IsChecked)
                CmdB.Parameters.AddWithValue("@ISAPP", GetAPPSel())
                CmdB.Parameters.AddWithValue("@UUID", Me.TUID)
                CmdB.Parameters.AddWithValue("@TITLECOLOR", Me.T_TitleColor.SelectedColor.A.ToString & "," & Me.T_TitleColor.SelectedColor.R.ToString & "," & Me.T_TitleColor.SelectedColor.G.ToString & "," & Me.T_TitleColor.SelectedColor.B.ToString)
                If Me.TempIco.Tag Is Nothing Then
                    CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
                Else
                    CmdB.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                End If
                CmdB.Parameters.AddWithValue("@TIPS", Me.T_TIPS.Text)
                CmdB.ExecuteType = DbExecuteType.NonQuery
                Dim Val2 As DbCommandExecuteResult = CmdB.Execute()
                If Val2.ErrMsg = "" Then Me.W.Close() Else C1.WPF.C1MessageBox.Show(Val2.ErrMsg, MsgT3)
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3)
        End Try

    End Sub

    ''' <summary>
    ''' Closes without running the save in OK_Click. Updates already sent by the apply-to-all
    ''' buttons stay in the database.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Cancel.Click
        Me.W.Close()
    End Sub

    ''' <summary>
    ''' Opens ChildTemplate in a new fixed-size modal window and hands it the loaded GID and that
    ''' window. The local W shadows the field, so Me.W is not changed.
    ''' </summary>
    Private Sub TempList_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles TempList.Click
        Dim W As New C1.WPF.C1Window
        Dim D As New ChildTemplate
        W.Style = Application.Current.Resources("C1WindowStyle")
        D.GID = Me.GID : D.W = W : W.Content = D
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.Header = "模板列表"
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Ticking IsPop when both sizes are 0 sets height 300 and width 500, then applies the
    ''' IsHideTool rule again, which enables that box. Unticking IsPop leaves the sizes as they are.
    ''' </summary>
    Private Sub IsPop_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsPop.Click
        If Me.IsPop.IsChecked = True Then
            If Me.T_H.Value = 0 And Me.T_W.Value = 0 Then Me.T_H.Value = 300 : Me.T_W.Value = 500
        End If
        If Me.IsSuper.IsChecked Or Me.T_H.Value <> 0 Or Me.T_W.Value <> 0 Then
            Me.IsHideTool.IsEnabled = True
        Else
            Me.IsHideTool.IsEnabled = False
            Me.IsHideTool.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Restores the built-in icon for the current TempType and clears Tag, so the next save or
    ''' apply writes the one-byte no-icon placeholder.
    ''' </summary>
    Private Sub B_GC_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_GC.Click
        If TempType = 1 Then
            Me.TempIco.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/ExcelICO.png", UriKind.Relative))
        ElseIf TempType = 2 Then
            Me.TempIco.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/OlapICO.png", UriKind.Relative))
        ElseIf TempType = 3 Then
            Me.TempIco.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/ChartICO.png", UriKind.Relative))
        End If
        Me.TempIco.Tag = Nothing
    End Sub

    ''' <summary>
    ''' The file is read once into a byte copy, and the bitmap decodes from that copy. Tag keeps the
    ''' bytes that are saved; Source is for display only.
    ''' </summary>
    Private Sub TempIco_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TempIco.MouseLeftButtonDown
        Dim OFD As New Microsoft.Win32.OpenFileDialog
        OFD.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
        OFD.Multiselect = False
        Try
            If OFD.ShowDialog = True Then
                Dim B() As Byte
                ' Using closes the file stream once its bytes are copied, so the chosen file is
                ' not held open for as long as the bitmap exists.
                Using FS As IO.Stream = OFD.OpenFile
                    B = StreamToBytes(FS)
                End Using
                Dim Bit As New Windows.Media.Imaging.BitmapImage
                Bit.BeginInit()
                Bit.StreamSource = New IO.MemoryStream(B)
                Bit.EndInit()
                Me.TempIco.Source = Bit : Me.TempIco.Tag = B
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub

    ''' <summary>
    ''' After Yes, writes the current icon, or the one-byte placeholder, to every row of all three
    ''' template tables, whatever their type or group. The three updates are queued as
    ''' TransactionItems on CmdB and sent by one Execute with the Transaction execute type.
    ''' </summary>
    Private Sub B_GA_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_GA.Click
        C1.WPF.C1MessageBox.Show("是否将当前图标应用到所有模板？", MsgT1, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question,
            Sub(Type As Integer)
                ' Only Yes runs the update; any other result leaves every
                ' template unchanged.
                If Type = MessageBoxResult.Yes Then
                    ClearCmdB()
                    CmdB.CommandText = "A"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.Transaction
                    Dim T As New TransactionItem
                    T.CommandText = "UPDATE SYS_TEMPLATE SET ICO=@ICO"
                    T.CommandType = DbCommandType.Text
                    ' Each TransactionItem carries its own Parameters collection, so @ICO is bound
                    ' separately for each of the three statements.
                    If Me.TempIco.Tag Is Nothing Then
                        T.Parameters.AddWithValue("@ICO", New Byte(0) {})
                    Else
                        T.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                    End If
                    CmdB.Transaction.Add(T)
                    T = New TransactionItem
                    T.CommandText = "UPDATE SYS_TEMPLATE_OLAP SET ICO=@ICO"
                    T.CommandType = DbCommandType.Text
                    If Me.TempIco.Tag Is Nothing Then
                        T.Parameters.AddWithValue("@ICO", New Byte(0) {})
                    Else
                        T.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                    End If
                    CmdB.Transaction.Add(T)
                    T = New TransactionItem
                    T.CommandText = "UPDATE SYS_TEMPLATE_CHART SET ICO=@ICO"
                    T.CommandType = DbCommandType.Text
                    If Me.TempIco.Tag Is Nothing Then
                        T.Parameters.AddWithValue("@ICO", New Byte(0) {})
                    Else
                        T.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                    End If
                    CmdB.Transaction.Add(T)
                    Dim Val As DbCommandExecuteResult = CmdB.Execute()
                    If Val.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show("操作已经完成，刷新模板列表即可！", MsgT1, , C1.WPF.C1MessageBoxIcon.Information)
                    Else
                        C1.WPF.C1MessageBox.Show(Val.ErrMsg, MsgT3)
                    End If
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' After Yes, the update is limited to the table of the current TempType and to rows whose GID
    ''' equals the GID read at load. A group picked in T_Group but not yet saved is not used, and
    ''' any answer other than Yes does nothing.
    ''' </summary>
    Private Sub B_GB_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_GB.Click
        C1.WPF.C1MessageBox.Show("是否将当前图标应用到本分组相同类型的所有模板？", MsgT1, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question,
            Sub(Type As Integer)
                If Type = MessageBoxResult.Yes Then
                    ClearCmdB()
                    If TempType = 1 Then
                        CmdB.CommandText = "UPDATE SYS_TEMPLATE SET ICO=@ICO WHERE GID=@GID"
                    ElseIf TempType = 2 Then
                        CmdB.CommandText = "UPDATE SYS_TEMPLATE_OLAP SET ICO=@ICO WHERE GID=@GID"
                    ElseIf TempType = 3 Then
                        CmdB.CommandText = "UPDATE SYS_TEMPLATE_CHART SET ICO=@ICO WHERE GID=@GID"
                    End If
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    If Me.TempIco.Tag Is Nothing Then
                        CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
                    Else
                        CmdB.Parameters.AddWithValue("@ICO", Me.TempIco.Tag)
                    End If
                    CmdB.Parameters.AddWithValue("@GID", GID)
                    Dim Val As DbCommandExecuteResult = CmdB.Execute()
                    If Val.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show("操作已经完成，刷新模板列表即可！", MsgT1, , C1.WPF.C1MessageBoxIcon.Information)
                    Else
                        C1.WPF.C1MessageBox.Show(Val.ErrMsg, MsgT3)
                    End If
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Copies the master box's state to sixteen hide-button boxes, so one click ticks or unticks
    ''' all of them. IsHideTool is not among them, so its enable rule is unaffected.
    ''' </summary>
    Private Sub IsButtonAll_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsButtonAll.Click
        Me.IsHideSave.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideSaveNew.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHidePrint.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideOut.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHidePic.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideUpload.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideInsertRow.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideInsertRows.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideDelRow.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideFind.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideCamera.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideSubmit.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideBack.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsOOBEP.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHideProgress.IsChecked = Me.IsButtonAll.IsChecked
        Me.IsHidePreview.IsChecked = Me.IsButtonAll.IsChecked
    End Sub

    ''' <summary>
    ''' Copies the master state to eight display boxes, IsLeftTab and IsColor included. Ticking
    ''' IsColor this way makes the next save write the picker's color as SELCOLOR.
    ''' </summary>
    Private Sub IsShowAll_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsShowAll.Click
        Me.IsGridline.IsChecked = Me.IsShowAll.IsChecked
        Me.IsHeading.IsChecked = Me.IsShowAll.IsChecked
        Me.IsSheet.IsChecked = Me.IsShowAll.IsChecked
        Me.IsHScrollBar.IsChecked = Me.IsShowAll.IsChecked
        Me.IsVScrollBar.IsChecked = Me.IsShowAll.IsChecked
        Me.IsZero.IsChecked = Me.IsShowAll.IsChecked
        Me.IsLeftTab.IsChecked = Me.IsShowAll.IsChecked
        Me.IsColor.IsChecked = Me.IsShowAll.IsChecked
    End Sub

    ''' <summary>
    ''' Applies the IsHideTool rule again when IsSuper changes. Unticking IsSuper while both sizes
    ''' are 0 also unticks IsHideTool.
    ''' </summary>
    Private Sub IsSuper_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsSuper.Click
        If Me.IsSuper.IsChecked Or Me.T_H.Value <> 0 Or Me.T_W.Value <> 0 Then
            Me.IsHideTool.IsEnabled = True
        Else
            Me.IsHideTool.IsEnabled = False
            Me.IsHideTool.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Uses the same byte-copy approach as the icon picker, with the bytes kept in TempBack.Tag for
    ''' BACKIMG; here the filter offers PNG and JPG as two separate choices. Clearing the local B
    ''' only drops this method's reference, and the Tag still holds the array.
    ''' </summary>
    Private Sub TempBack_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TempBack.MouseLeftButtonDown
        Dim OFD As New Microsoft.Win32.OpenFileDialog
        OFD.Filter = "图片文件(*.png)|*.png|图片文件(*.jpg)|*.jpg"
        OFD.Multiselect = False
        Try
            If OFD.ShowDialog = True Then
                Dim B() As Byte
                Using FS As IO.Stream = OFD.OpenFile
                    B = StreamToBytes(FS)
                End Using
                Dim Bit As New Windows.Media.Imaging.BitmapImage
                Bit.BeginInit()
                Bit.StreamSource = New IO.MemoryStream(B)
                Bit.EndInit()
                Me.TempBack.Source = Bit : Me.TempBack.Tag = B
                B = Nothing
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the built-in background and clears Tag, so the next save writes the one-byte
    ''' placeholder to BACKIMG.
    ''' </summary>
    Private Sub B_BC_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_BC.Click
        Me.TempBack.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/D21.png", UriKind.Relative))
        Me.TempBack.Tag = Nothing
    End Sub

    ''' <summary>
    ''' After Yes, writes the current background, opacity and fill index to every SYS_TEMPLATE row;
    ''' the OLAP and chart tables are not touched.
    ''' </summary>
    Private Sub B_BA_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_BA.Click
        C1.WPF.C1MessageBox.Show("是否将当前图片应用到所有模板？", MsgT1, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question,
            Sub(Type As Integer)
                If Type = MessageBoxResult.Yes Then
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_TEMPLATE SET BACKIMG=@BACK,BACKOPA=@BACKOPA,BACKFILL=@BACKFILL"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    If Me.TempBack.Tag Is Nothing Then
                        CmdB.Parameters.AddWithValue("@BACK", New Byte(0) {})
                    Else
                        CmdB.Parameters.AddWithValue("@BACK", Me.TempBack.Tag)
                    End If
                    CmdB.Parameters.AddWithValue("@BACKOPA", Me.T_Opacity.Value)
                    CmdB.Parameters.AddWithValue("@BACKFILL", Me.T_BackFill.SelectedIndex)
                    Dim Val As DbCommandExecuteResult = CmdB.Execute()
                    If Val.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show("操作已经完成！", MsgT1, , C1.WPF.C1MessageBoxIcon.Information)
                    Else
                        C1.WPF.C1MessageBox.Show(Val.ErrMsg, MsgT3)
                    End If
                End If
            End Sub)
    End Sub
    ''' <summary>
    ''' Adds one combo item per row of Ds(1), with GROUPNAME as the text and GID in Tag, and selects
    ''' the item whose GID equals the loaded GID. If no row matches, nothing is selected, and saving
    ''' fails until a group is picked.
    ''' </summary>
    Private Sub BuildingGroup()
        Dim GCount As Integer
        GCount = Ds(1).Rows.Count
        For i As Integer = 1 To GCount
            Dim Item As New C1.WPF.C1ComboBoxItem
            Item.Content = Ds(1).Rows(i - 1).Item("GROUPNAME") : Item.Tag = Ds(1).Rows(i - 1).Item("GID")
            Me.T_Group.Items.Add(Item)
            ' Items are appended in row order, so row i - 1 lands at combo index i - 1 as long as
            ' T_Group starts with no items.
            If Ds(1).Rows(i - 1).Item("GID") = GID Then Me.T_Group.SelectedIndex = i - 1
        Next i
    End Sub
    ''' <summary>
    ''' Adds one CheckBox per design user from Ds(2), with the user name as content and the UUID in
    ''' Tag. A box is ticked when InStr finds its UUID inside TUID; InStr is 1-based, so any match
    ''' returns at least 1. For example, TUID 'u1,u3,' ticks u1 and u3. Errors are shown and not
    ''' passed on.
    ''' </summary>
    Private Sub BuildingUser()
        Try
            UserList = Ds(2)
            Dim Count As Integer = UserList.Rows.Count
            For I As Integer = 1 To Count
                Dim CB As New CheckBox
                CB.Content = UserList.Rows(I - 1).Item("USERNAME").ToString
                CB.Tag = UserList.Rows(I - 1).Item("UUID").ToString
                If InStr(Me.TUID, CB.Tag.ToString) > 0 Then CB.IsChecked = True
                Me.ULBox.Items.Add(CB)
            Next I
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub

    ''' <summary>
    ''' After Yes, writes the frame color to every SYS_TEMPLATE row. That is the picker's A,R,G,B
    ''' string when IsColor is ticked; otherwise it is an empty string, which removes the frame
    ''' color from all of those rows.
    ''' </summary>
    Private Sub B_CA_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_CA.Click
        C1.WPF.C1MessageBox.Show("是否将外框色应用到所有模板？", MsgT1, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question,
            Sub(Type As Integer)
                If Type = MessageBoxResult.Yes Then
                    ClearCmdB()
                    CmdB.CommandText = "UPDATE SYS_TEMPLATE SET SELCOLOR=@SELCOLOR"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    If Me.IsColor.IsChecked = False Then
                        CmdB.Parameters.AddWithValue("@SELCOLOR", "")
                    Else
                        CmdB.Parameters.AddWithValue("@SELCOLOR", Me.T_ForeColor.SelectedColor.A.ToString & "," & Me.T_ForeColor.SelectedColor.R.ToString & "," & Me.T_ForeColor.SelectedColor.G.ToString & "," & Me.T_ForeColor.SelectedColor.B.ToString)
                    End If
                    Dim Val As DbCommandExecuteResult = CmdB.Execute()
                    If Val.ErrMsg = "" Then
                        C1.WPF.C1MessageBox.Show("操作已经完成！", MsgT1, , C1.WPF.C1MessageBoxIcon.Information)
                    Else
                        C1.WPF.C1MessageBox.Show(Val.ErrMsg, MsgT3)
                    End If
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' IsCloseSave and IsCloseMsg exclude each other: ticking one clears the other, and both may be
    ''' left unticked.
    ''' </summary>
    Private Sub IsCloseSave_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsCloseSave.Click
        If Me.IsCloseSave.IsChecked = True Then Me.IsCloseMsg.IsChecked = False
    End Sub

    Private Sub IsCloseMsg_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsCloseMsg.Click
        If Me.IsCloseMsg.IsChecked = True Then Me.IsCloseSave.IsChecked = False
    End Sub

    ''' <summary>
    ''' Opens ChildUser in a fixed 755 x 440 modal window, passing this template's RID. The local W
    ''' shadows the field, so the RID is read explicitly from Me.W.Tag.
    ''' </summary>
    Private Sub B_Pur_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Pur.Click
        Dim W As New C1.WPF.C1Window
        Dim D As New ChildUser
        W.Style = Application.Current.Resources("C1WindowStyle")
        D.RID = Me.W.Tag : D.W = W : D.Width = 755 : D.Height = 440 : W.Content = D
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.Header = "设置权限"
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Fills a default library and class pair that passes the both-or-neither and count checks in
    ''' OK_Click.
    ''' </summary>
    Private Sub B_Add_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Add.Click
        Me.T_DllName.Text = "KB_VBA.dll"
        Me.T_ClassName.Text = "StandardInterface"
    End Sub

    ''' <summary>
    ''' Clearing both fields together keeps the both-or-neither check in OK_Click satisfied.
    ''' </summary>
    Private Sub B_Del_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Del.Click
        Me.T_DllName.Text = ""
        Me.T_ClassName.Text = ""
    End Sub

    ''' <summary>
    ''' Ticks one of five radio buttons for levels 0 to 4. Any value outside 1 to 4, such as 7,
    ''' selects IsAPP0, so GetAPPSel saves it back as 0.
    ''' </summary>
    Private Sub SetAPPSel(value As Integer)
        If value = 4 Then
            Me.IsAPP4.IsChecked = True
        ElseIf value = 3 Then
            Me.IsAPP3.IsChecked = True
        ElseIf value = 2 Then
            Me.IsAPP2.IsChecked = True
        ElseIf value = 1 Then
            Me.IsAPP1.IsChecked = True
        Else
            Me.IsAPP0.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Checks the buttons from 4 down to 1 and returns the level of the first one ticked, or 0 when
    ''' none of those four is ticked; IsAPP2 ticked alone gives 2.
    ''' </summary>
    Private Function GetAPPSel() As Integer
        If Me.IsAPP4.IsChecked Then
            GetAPPSel = 4
        ElseIf Me.IsAPP3.IsChecked Then
            GetAPPSel = 3
        ElseIf Me.IsAPP2.IsChecked Then
            GetAPPSel = 2
        ElseIf Me.IsAPP1.IsChecked Then
            GetAPPSel = 1
        Else
            GetAPPSel = 0
        End If
    End Function
End Class
