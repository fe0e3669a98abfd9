' Declares the controls of the DesignFormula user control as Friend WithEvents fields, so code
' anywhere in this partial class can read and set them by name. Because they are WithEvents, a
' method declared with Handles on one of these fields receives that control's events, and
' assigning a new object to the field moves those handlers to it. Each field is Nothing until
' something assigns it, so code must not touch them before the visual tree is built. The controls
' fall into a tabbed settings area, several data grids, a toolbar strip, a tile view with trees,
' and a row of command buttons.
Option Explicit On
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.Toolbar
Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' SP1 holds a ColumnDefinition rather than a control, so code can read or change that layout
    ''' column's width directly.
    ''' </summary>
    Friend WithEvents LayoutRoot As Grid
    Friend WithEvents SP1 As ColumnDefinition
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabItem0 As TabItem
    Friend WithEvents Grid3 As Grid
    Friend WithEvents IsDistinct As CheckBox
    Friend WithEvents ExecAdd As CheckBox
    Friend WithEvents ExecEdit As CheckBox
    Friend WithEvents ExecView As CheckBox
    Friend WithEvents ExecChange As CheckBox
    Friend WithEvents ExecManage As CheckBox
    ''' <summary>
    ''' ButtonList is the only combo box among the options check boxes, so code reading this group
    ''' must treat its selected item separately from the IsChecked values.
    ''' </summary>
    Friend WithEvents ButtonList As C1ComboBox
    Friend WithEvents ExecSave As CheckBox
    Friend WithEvents ExecDel As CheckBox
    Friend WithEvents ExecSub As CheckBox
    Friend WithEvents ExecBack As CheckBox
    ''' <summary>
    ''' WPF radio buttons that share a parent or a GroupName exclude each other, so at most one of
    ''' ExecSave1 and ExecSave2 can be checked there; declaring them together here does not group
    ''' them.
    ''' </summary>
    Friend WithEvents ExecSave1 As RadioButton
    Friend WithEvents ExecSave2 As RadioButton
    Friend WithEvents TabControl0 As TabControl
    Friend WithEvents TabItem3 As TabItem
    Friend WithEvents Rectangle1 As System.Windows.Shapes.Rectangle
    Friend WithEvents Label1 As TextBlock
    Friend WithEvents T_Name As C1TextBoxBase
    ''' <summary>
    ''' T_Seq is a masked text box, so its text follows the mask and arrives as a string that code
    ''' must convert before using it as a number.
    ''' </summary>
    Friend WithEvents T_Seq As C1MaskedTextBox
    Friend WithEvents IsEnable As CheckBox
    ''' <summary>
    ''' The FormulaType radio buttons are declared between check boxes; their numbering and position
    ''' here say nothing about which of them exclude each other at run time.
    ''' </summary>
    Friend WithEvents FormulaType1 As RadioButton
    Friend WithEvents FormulaType5 As RadioButton
    Friend WithEvents IsShare As CheckBox
    Friend WithEvents FormulaType8 As RadioButton
    Friend WithEvents DeleteRow As CheckBox
    Friend WithEvents IsClearAll As CheckBox
    Friend WithEvents IsClearFill As CheckBox
    Friend WithEvents T_Remark As C1TextBoxBase
    Friend WithEvents IsFlow As CheckBox
    Friend WithEvents T_Nodes As ListBox
    Friend WithEvents T_ColumnSort As C1TextBoxBase
    Friend WithEvents IsProcedure As CheckBox
    ''' <summary>
    ''' T_Top is a numeric box, so code reads a number from it rather than parsing text.
    ''' </summary>
    Friend WithEvents T_Top As C1NumericBox
    Friend WithEvents IsGroup As CheckBox
    Friend WithEvents IsUL As CheckBox
    Friend WithEvents IsPC As CheckBox
    Friend WithEvents IsTP As CheckBox
    Friend WithEvents IsPreview As CheckBox
    Friend WithEvents TabItem4 As TabItem
    Friend WithEvents Grid2 As Grid
    ''' <summary>
    ''' ListNot, the four B_Move buttons and TreeTemp are declared in one block under TabItem4.
    ''' </summary>
    Friend WithEvents ListNot As ListBox
    Friend WithEvents B_Move1 As Button
    Friend WithEvents B_Move4 As Button
    Friend WithEvents B_Move2 As Button
    Friend WithEvents B_Move3 As Button
    Friend WithEvents TreeTemp As C1TreeView
    Friend WithEvents TabItem1 As TabItem
    Friend WithEvents TabControl2 As TabControl
    ''' <summary>
    ''' FI0 to FI6 are declared as tab items after TabControl2; the order of the fields does not set
    ''' the order of the tabs.
    ''' </summary>
    Friend WithEvents FI1 As TabItem
    Friend WithEvents FillTable As CheckBox
    Friend WithEvents T_FillTable As C1ComboBox
    ''' <summary>
    ''' Each C1DataGrid here is reachable by name, so code can set its items source, read the
    ''' selected row or change its columns without searching the visual tree.
    ''' </summary>
    Friend WithEvents TQ_FieldList As C1DataGrid
    Friend WithEvents TQ_FormulaWhere As C1TextBoxBase
    Friend WithEvents TQ_WZ As TextBlock
    Friend WithEvents IsLock As CheckBox
    Friend WithEvents TQ_Max As Button
    Friend WithEvents FI2 As TabItem
    Friend WithEvents Grid4 As Grid
    Friend WithEvents ListGrid As C1DataGrid
    Friend WithEvents LB_FormulaWhere As C1TextBoxBase
    Friend WithEvents LB_WZ As TextBlock
    Friend WithEvents C_ListType As C1DropDown
    Friend WithEvents C_ONE As C1ComboBox
    Friend WithEvents C_TWO As C1ComboBox
    Friend WithEvents B_Clear As Button
    Friend WithEvents B_Set As Button
    Friend WithEvents B_Cancel As Button
    Friend WithEvents C_ONE_O As C1ComboBox
    Friend WithEvents C_TWO_O As C1ComboBox
    Friend WithEvents C_ONE_D As C1ComboBox
    Friend WithEvents C_TWO_D As C1ComboBox
    Friend WithEvents T_STATE As TextBlock
    Friend WithEvents C_ListSet As C1DropDown
    Friend WithEvents T_ListW As C1NumericBox
    Friend WithEvents T_ListH As C1NumericBox
    Friend WithEvents IsListSet As CheckBox
    Friend WithEvents IsListMax As CheckBox
    Friend WithEvents IsListOK As CheckBox
    Friend WithEvents IsListCancel As CheckBox
    Friend WithEvents IsListAll As CheckBox
    Friend WithEvents IsListIME As CheckBox
    Friend WithEvents IsListAdd As CheckBox
    Friend WithEvents IsListBS As CheckBox
    Friend WithEvents IsListLoad As CheckBox
    Friend WithEvents FillListTable As CheckBox
    Friend WithEvents T_FillListTable As C1ComboBox
    Friend WithEvents MergeSingle As CheckBox
    Friend WithEvents ISSingle As CheckBox
    Friend WithEvents LB_Max As Button
    Friend WithEvents FI3 As TabItem
    Friend WithEvents HX_FieldList As C1DataGrid
    ''' <summary>
    ''' A7 and A8, like A9 to A11 below, are grid columns held in fields, so code can reach a column
    ''' directly instead of looking it up by index in the grid's Columns collection.
    ''' </summary>
    Friend WithEvents A7 As C1.WPF.DataGrid.DataGridTextColumn
    Friend WithEvents A8 As C1.WPF.DataGrid.DataGridTextColumn
    Friend WithEvents HX_FormulaWhere As C1TextBoxBase
    Friend WithEvents HX_WZ As TextBlock
    Friend WithEvents HX_Max As Button
    Friend WithEvents FI4 As TabItem
    Friend WithEvents CD_FieldList As C1DataGrid
    Friend WithEvents A9 As C1.WPF.DataGrid.DataGridTextColumn
    Friend WithEvents A10 As C1.WPF.DataGrid.DataGridTextColumn
    Friend WithEvents A11 As C1.WPF.DataGrid.DataGridTextColumn
    Friend WithEvents FI5 As TabItem
    Friend WithEvents R_DR As RadioButton
    Friend WithEvents R_DM As RadioButton
    Friend WithEvents SC_FormulaWhere As C1TextBoxBase
    Friend WithEvents Label2_Copy3 As TextBlock
    Friend WithEvents FI0 As TabItem
    Friend WithEvents FormulaContent As C1TextBoxBase
    Friend WithEvents FormulaWhere As C1TextBoxBase
    Friend WithEvents SQL_WZ As TextBlock
    Friend WithEvents SQL_Max As Button
    Friend WithEvents FI6 As TabItem
    Friend WithEvents VC As C1TextBoxBase
    Friend WithEvents Label2_Copy As TextBlock
    Friend WithEvents VM As C1TextBoxBase
    Friend WithEvents Label2_Copy1 As TextBlock
    Friend WithEvents VN As CheckBox
    ''' <summary>
    ''' The toolbar buttons are declared out of numeric order (B_11 before B_10, B_14 before B_12);
    ''' the order of fields has no effect on how the buttons appear.
    ''' </summary>
    Friend WithEvents C1Toolbar3 As C1ToolbarStrip
    Friend WithEvents B_0 As C1ToolbarButton
    Friend WithEvents B_SQL As C1ToolbarButton
    Friend WithEvents B_Alias As C1ToolbarButton
    Friend WithEvents B_AddList As C1ToolbarButton
    Friend WithEvents B_DelList As C1ToolbarButton
    Friend WithEvents B_Up As C1ToolbarButton
    Friend WithEvents B_Down As C1ToolbarButton
    Friend WithEvents B_1 As C1ToolbarButton
    Friend WithEvents B_2 As C1ToolbarButton
    Friend WithEvents B_3 As C1ToolbarButton
    Friend WithEvents B_4 As C1ToolbarButton
    Friend WithEvents B_5 As C1ToolbarButton
    Friend WithEvents B_6 As C1ToolbarButton
    Friend WithEvents B_7 As C1ToolbarButton
    Friend WithEvents B_8 As C1ToolbarButton
    Friend WithEvents B_9 As C1ToolbarButton
    Friend WithEvents B_11 As C1ToolbarButton
    Friend WithEvents B_10 As C1ToolbarButton
    Friend WithEvents B_14 As C1ToolbarButton
    Friend WithEvents B_12 As C1ToolbarButton
    Friend WithEvents B_13 As C1ToolbarButton
    Friend WithEvents B_15 As C1ToolbarButton
    Friend WithEvents B_16 As C1ToolbarButton
    Friend WithEvents B_17 As C1ToolbarButton
    Friend WithEvents B_18 As C1ToolbarButton
    Friend WithEvents B_19 As C1ToolbarButton
    Friend WithEvents B_20 As C1ToolbarButton
    ''' <summary>
    ''' TileTools is a tile view; TVI1 is one of its items and TreeOther is a second tree view, next
    ''' to TreeTemp.
    ''' </summary>
    Friend WithEvents TileTools As C1.WPF.TileView.C1TileView
    Friend WithEvents TVI1 As C1.WPF.TileView.C1TileViewItem
    Friend WithEvents TreeOther As C1TreeView
    Friend WithEvents FormulaList As C1DataGrid
    ''' <summary>
    ''' These menu items are fields, so code can enable, disable or relabel each entry by name.
    ''' </summary>
    Friend WithEvents StartAllItem As MenuItem
    Friend WithEvents StopAllItem As MenuItem
    Friend WithEvents CopyCurrentItem As MenuItem
    Friend WithEvents CopyShareItem As MenuItem
    Friend WithEvents ViewID As MenuItem
    Friend WithEvents IsSQL As CheckBox
    Friend WithEvents T_Count As TextBlock
    ''' <summary>
    ''' B_New through B_Close are the final row of command buttons in this declaration list.
    ''' </summary>
    Friend WithEvents B_New As Button
    Friend WithEvents B_Edit As Button
    Friend WithEvents B_Del As Button
    Friend WithEvents B_GridUp As Button
    Friend WithEvents B_GridDown As Button
    Friend WithEvents B_Dictionary As Button
    Friend WithEvents B_Test As Button
    Friend WithEvents B_Save As Button
    Friend WithEvents B_Close As Button
End Class
