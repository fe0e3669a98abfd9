' Hosts a searchable data grid and a details grid, and saves the height of a resizable panel. The
' Find button, or Enter in the search box, applies the typed text as a filter. When a splitter
' drag ends, the panel height is written to SYS_USER for the current UUID and cached in
' UserHeight.
Imports System
Imports System.Data.Common
Imports System.Data.Wpf.Sqlite
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SpreadsheetGear
Imports C1.WPF
Imports C1.WPF.DataGrid
Partial Public Class SCDataView
    Inherits UserControl

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#Region ""
    Public Sub B_Find_Click(sender As Object, e As RoutedEventArgs) Handles B_Find.Click
        ' The filter is emptied and the And mode set before the search text is applied, so the
        ' text takes effect under that mode.
        Me.aa.Filter = ""
        Me.DataView.FiltersCombination = DataGridFilterCombination.And
        Me.aa.Filter = Me.T_Find.Text
    End Sub

    Private Sub T_Find_KeyDown(sender As Object, e As KeyEventArgs) Handles T_Find.KeyDown
        If e.Key = Key.Return Then
            ' Enter reuses the button handler, so both paths filter the same way.
            Me.B_Find_Click(Me.B_Find, New RoutedEventArgs())
        End If
    End Sub

    Private Sub SCDataView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataView.BottomRows(0).Visibility = Visibility.Collapsed
        Me.DataDetails.BottomRows(0).Visibility = Visibility.Collapsed
    End Sub

#End Region

    Private Sub SP6_DragCompleted(sender As Object, e As DragCompletedEventArgs) Handles SP6.DragCompleted
        ClearCmdB()
        ' Doubling single quotes keeps UUID inside its SQL string literal; ab'c becomes 'ab''c'.
        CmdB.CommandText = "UPDATE SYS_USER SET TREEHEIGHT = " & SP7.Height.Value.ToString & " Where UUID='" & Replace(UUID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim ResB As DbCommandExecuteResult = CmdB.Execute()
        ' A non-empty ErrMsg aborts before UserHeight changes, so the cached height only follows
        ' stored values.
        If ResB.ErrMsg <> "" Then
            C1MessageBox.Show(ResB.ErrMsg, MsgT3 & "E3044", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        ' CInt rounds to the nearest even integer on halves: 180.5 gives 180, 181.5 gives 182.
        UserHeight = CInt(SP7.Height.Value)
    End Sub

End Class
