' Declares the named controls of a WPF page as fields of the partial class BasicSys, which
' inherits Page and is marked as designer-generated, so its other members can live in other
' partial declarations of the same class. Every field is Friend WithEvents, so assigning a control
' to it attaches any handlers in the class that name it in a Handles clause, and code elsewhere in
' the assembly can reach it. The fields come in runs that start with a C1TileViewItem and continue
' with that tile's buttons, input boxes, check boxes and C1DataGrid lists, giving one tile per
' area of the page.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.TileView
Imports C1.WPF.DataGrid
Imports C1.WPF.DataGrid.Filters
Imports C1.WPF.DateTimeEditors
Imports System.Data.Wpf.Sqlite.Linq

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class BasicSys
    Inherits Page

    ''' <summary>
    ''' Holds the page's root Grid; the tile view and its items are declared after it.
    ''' </summary>
    Friend WithEvents LayoutRoot As Grid
    Friend WithEvents CTV As C1TileView
    ''' <summary>
    ''' This tile's fields run down to B_Save and mix plain TextBoxes, C1MaskedTextBoxes, a
    ''' C1NumericBox and CheckBoxes, so code that reads or fills the tile must use each control's
    ''' own value property.
    ''' </summary>
    Friend WithEvents SysTVI As C1TileViewItem
    Friend WithEvents T_Title As TextBox
    Friend WithEvents TPBT As StackPanel
    Friend WithEvents TB_Title As TextBlock
    Friend WithEvents T_TitleImg As TextBox
    Friend WithEvents B_TC As Button
    Friend WithEvents B_TI As Button
    Friend WithEvents T_TopImg As TextBox
    Friend WithEvents B_LC As Button
    Friend WithEvents B_LI As Button
    Friend WithEvents T_Company As TextBox
    Friend WithEvents T_Support As TextBox
    Friend WithEvents T_Remark As TextBox
    Friend WithEvents T_HelpName As C1MaskedTextBox
    Friend WithEvents T_HelpUrl As C1MaskedTextBox
    Friend WithEvents T_ReportName As C1MaskedTextBox
    Friend WithEvents T_VerName As C1MaskedTextBox
    Friend WithEvents T_PassLen As C1NumericBox
    Friend WithEvents IsTask As CheckBox
    Friend WithEvents IsReport As CheckBox
    Friend WithEvents IsUserLock As CheckBox
    Friend WithEvents IsAdminLock As CheckBox
    Friend WithEvents IsZip As CheckBox
    Friend WithEvents IsModule As CheckBox
    Friend WithEvents IsAgentTask As CheckBox
    Friend WithEvents IsJKD As CheckBox
    Friend WithEvents IsKey As CheckBox
    ''' <summary>
    ''' The C1ProgressBar sits in the same run as B_Save, ahead of the next tile's fields.
    ''' </summary>
    Friend WithEvents PBLoad As C1ProgressBar
    Friend WithEvents B_Save As Button
    ''' <summary>
    ''' The department tile pairs a C1TreeView with a C1DataGrid, so the same records can be shown
    ''' both as a tree and as a flat list.
    ''' </summary>
    Friend WithEvents DeptTVI As C1TileViewItem
    Friend WithEvents B_Dept_Add As Button
    Friend WithEvents B_Dept_Edit As Button
    Friend WithEvents B_Dept_Del As Button
    Friend WithEvents B_Dept_Refresh As Button
    Friend WithEvents B_Dept_Input As Button
    Friend WithEvents T_DeptParent As TextBlock
    Friend WithEvents T_DeptNumber As TextBox
    Friend WithEvents T_DeptName As TextBox
    Friend WithEvents T_DeptRemark As TextBox
    Friend WithEvents T_DeptCustom1 As TextBox
    Friend WithEvents T_DeptCustom2 As TextBox
    Friend WithEvents T_DeptCustom3 As TextBox
    Friend WithEvents TreeDept As C1TreeView
    Friend WithEvents DataDept As C1DataGrid
    ''' <summary>
    ''' A MenuItem held as a field can have its click handled through a Handles clause, like the
    ''' buttons.
    ''' </summary>
    Friend WithEvents ViewDeptID As MenuItem
    Friend WithEvents UserTVI As C1TileViewItem
    Friend WithEvents B_User_Add As Button
    Friend WithEvents B_User_Edit As Button
    Friend WithEvents B_User_Del As Button
    Friend WithEvents B_User_Clear As Button
    Friend WithEvents B_User_Refresh As Button
    Friend WithEvents T_Find As C1MaskedTextBox
    Friend WithEvents B_User_Input As Button
    Friend WithEvents B_User_Data As Button
    Friend WithEvents B_User_Purview As Button
    Friend WithEvents IsRL As CheckBox
    Friend WithEvents T_UserName As TextBox
    Friend WithEvents T_LoginName As TextBox
    ''' <summary>
    ''' A WPF PasswordBox does not expose its Password as a bindable dependency property, so its
    ''' text has to be read and set in code.
    ''' </summary>
    Friend WithEvents T_Password As PasswordBox
    Friend WithEvents T_Mobile As TextBox
    Friend WithEvents T_EMail As TextBox
    Friend WithEvents IsEnable As CheckBox
    Friend WithEvents IsLock As CheckBox
    Friend WithEvents IsAPP As CheckBox
    Friend WithEvents IsSync As CheckBox
    Friend WithEvents DataUser As C1DataGrid
    Friend WithEvents aa As C1FullTextSearchBehavior
    ''' <summary>
    ''' These data-type fields come after UserTVI with no tile item of their own, so in this list
    ''' they belong to the user tile's run.
    ''' </summary>
    Friend WithEvents B_Type_Refresh As Button
    Friend WithEvents T_DataTypeName As TextBox
    Friend WithEvents T_KeyWord As TextBox
    Friend WithEvents DataDataType As C1DataGrid
    ''' <summary>
    ''' The log tile holds two separate C1DataGrids, DataLog and MsgLog, each of which can be loaded
    ''' and cleared on its own.
    ''' </summary>
    Friend WithEvents LogTVI As C1TileViewItem
    Friend WithEvents B_Log_Clear As Button
    Friend WithEvents B_Log_Out As Button
    Friend WithEvents B_Log_Refresh As Button
    Friend WithEvents R_G As Grid
    Friend WithEvents R_X As RadioButton
    Friend WithEvents T_Count As TextBlock
    Friend WithEvents DataLog As C1DataGrid
    Friend WithEvents MsgLog As C1DataGrid
    Friend WithEvents UsersTVI As C1TileViewItem
    Friend WithEvents B_Users_Add As Button
    Friend WithEvents B_Users_Edit As Button
    Friend WithEvents B_Users_Del As Button
    Friend WithEvents B_Users_Refresh As Button
    Friend WithEvents T_UsersSeq As TextBox
    Friend WithEvents T_UsersName As TextBox
    Friend WithEvents T_UsersRemark As TextBox
    Friend WithEvents DataUsers As C1DataGrid
    Friend WithEvents B_Users_User As Button
    Friend WithEvents B_Users_Purview As Button
    Friend WithEvents OnlineTVI As C1TileViewItem
    Friend WithEvents B_Online_Refresh As Button
    Friend WithEvents B_Online_Stop As Button
    Friend WithEvents T_OnlineCount As TextBlock
    ''' <summary>
    ''' The backup tile is the last run and ends the class; it adds a C1MaskedTextBox beside plain
    ''' TextBoxes for its inputs.
    ''' </summary>
    Friend WithEvents BackupTVI As C1TileViewItem
    Friend WithEvents B_Backup_Exc As Button
    Friend WithEvents B_Backup_Res As Button
    Friend WithEvents B_Backup_Del As Button
    Friend WithEvents B_Backup_Refresh As Button
    Friend WithEvents B_Backup_Clear As Button
    Friend WithEvents T_Database As TextBox
    Friend WithEvents T_Backup As C1MaskedTextBox
    Friend WithEvents T_Flies As TextBox
End Class
