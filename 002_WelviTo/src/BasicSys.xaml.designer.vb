Partial Public Class BasicSys
    Inherits Global.System.Windows.Controls.Page
    
    '''<summary>
    '''ViewUserID 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents ViewUserID As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''UserProperty 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents UserProperty As Global.C1.WPF.C1TabControl

    '''<summary>
    '''TreeUser 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents TreeUser As Global.C1.WPF.C1TreeView
    
    '''<summary>
    '''UsersGroup 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents UsersGroup As Global.C1.WPF.C1TabItem
    
    '''<summary>
    '''ListUsers 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents ListUsers As Global.C1.WPF.C1ListBox

    '''<summary>
    '''T_CustomText1 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomText1 As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_CustomText2 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomText2 As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_CustomText3 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomText3 As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_CustomText4 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomText4 As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_CustomText5 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomText5 As Global.C1.WPF.C1TextBoxBase

    '''<summary>
    '''T_CustomInt1 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomInt1 As Global.C1.WPF.C1NumericBox

    '''<summary>
    '''T_CustomInt2 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomInt2 As Global.C1.WPF.C1NumericBox

    '''<summary>
    '''T_CustomDate1 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomDate1 As Global.C1.WPF.DateTimeEditors.C1DateTimePicker

    '''<summary>
    '''T_CustomDate2 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_CustomDate2 As Global.C1.WPF.DateTimeEditors.C1DateTimePicker
    
    '''<summary>
    '''GroupTVI 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents GroupTVI As Global.C1.WPF.TileView.C1TileViewItem
    
    '''<summary>
    '''B_Group_Add 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_Group_Add As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_Group_Edit 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_Group_Edit As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_Group_Del 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_Group_Del As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_Group_Refresh 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_Group_Refresh As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''T_GroupNumber 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_GroupNumber As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''T_GroupName 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_GroupName As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''T_GroupParent 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_GroupParent As Global.C1.WPF.C1ComboBox
    
    '''<summary>
    '''GroupIco 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents GroupIco As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''B_GC 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_GC As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_GP 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_GP As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_GA 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_GA As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''T_GroupRemark 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_GroupRemark As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''IsExpanded 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents IsExpanded As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''IsGModule 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents IsGModule As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''T_MaxNum 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_MaxNum As Global.C1.WPF.C1NumericBox
    
    '''<summary>
    '''TreeGroup 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents TreeGroup As Global.C1.WPF.C1TreeView
    
    '''<summary>
    '''DataGroup 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents DataGroup As Global.C1.WPF.DataGrid.C1DataGrid

    '''<summary>
    '''ViewGroupID 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents ViewGroupID As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''AutoIDTVI 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents AutoIDTVI As Global.C1.WPF.TileView.C1TileViewItem
    
    '''<summary>
    '''B_ID_Add 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_Add As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_ID_Edit 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_Edit As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_ID_Del 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_Del As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_ID_Refresh 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_Refresh As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''ExampleID 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents ExampleID As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''T_IDName 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_IDName As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''T_IDSet 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_IDSet As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''T_IDDate 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_IDDate As Global.C1.WPF.C1ComboBox
    
    '''<summary>
    '''T_IDLen 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_IDLen As Global.C1.WPF.C1NumericBox
    
    '''<summary>
    '''T_IDMax 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents T_IDMax As Global.C1.WPF.C1NumericBox
    
    '''<summary>
    '''C_IDIsAgain 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents C_IDIsAgain As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''DataAutoID 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents DataAutoID As Global.C1.WPF.DataGrid.C1DataGrid
    
    '''<summary>
    '''B_ID_AllLock 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_AllLock As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''B_ID_AllDel 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_ID_AllDel As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''DataAgain 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents DataAgain As Global.C1.WPF.DataGrid.C1DataGrid
    
    '''<summary>
    '''DataTypeTVI 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents DataTypeTVI As Global.C1.WPF.TileView.C1TileViewItem
    
    '''<summary>
    '''B_Type_Edit 控件。
    '''</summary>
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")> _
    Friend WithEvents B_Type_Edit As Global.System.Windows.Controls.Button
    
End Class
