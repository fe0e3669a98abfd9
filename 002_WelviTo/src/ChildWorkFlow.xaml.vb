Imports System.Windows

Partial Public Class ChildWorkFlow
    '关联窗口
    Public W As C1.WPF.C1Window
    '相关表的id（记录id）
    Public RID As String
    '相关的工作流模板或直接工作流实例的id
    Public WFID As String
    ''' <summary>
    ''' Any value other than 1 leaves the form and attachments hidden.
    ''' </summary>
    Public TP As Integer '只直接工作流（=1）显示流程表单、流程附件
    Private T, L, U, D, S As System.Data.Wpf.Sqlite.DataTable

End Class
