Imports WelviTo
Imports Xunit

''' <summary>
''' The stored workflow text (SYS_WORKFLOW.FW) as ChildWorkFlow reads and writes it: what the flow
''' code reads by position (a node's ID, name and settings in parts 1, 2 and 8; a link's Src, Dst
''' and condition in parts 1 to 3) must come back where it was.
''' </summary>
Public Class WorkFlowEntryTests
    Private Const FW As String = "Type=Node▲ID=n1▲Name=Start▲a▲b▲c▲d▲e▲NT=起始△NNF=△RID=|" &
        "Type=Node▲ID=n2▲Name=Check▲a▲b▲c▲d▲e▲NT=普通△NNF=△RID=▲Left=200▲Top=40|" &
        "Type=Link▲Src=n1▲Dst=n2▲[T].F1 > 3"

    <Fact>
    Public Sub Parse_ThenCompose_GivesTheTextBack()
        Assert.Equal(FW, WorkFlowEntry.Compose(WorkFlowEntry.Parse(FW)))
        Assert.Empty(WorkFlowEntry.Parse(""))
    End Sub

    <Fact>
    Public Sub Parse_TellsNodesFromLinks_WithTheValuesTheFlowCodeReads()
        Dim E = WorkFlowEntry.Parse(FW)
        Assert.Equal({True, True, False}, E.Select(Function(X) X.IsNode).ToArray())
        Assert.Equal({False, False, True}, E.Select(Function(X) X.IsLink).ToArray())
        Assert.Equal("n2", E(1).GetValue(1))
        Assert.Equal("Check", E(1).GetValue(2))
        Assert.Equal("n1", E(2).GetValue(1))
        Assert.Equal("n2", E(2).GetValue(2))
        Assert.Equal("[T].F1 > 3", E(2).Condition)
        Assert.Equal(200.0, E(1).GetNumber("Left"))
        Assert.Null(E(0).GetNumber("Left"))
    End Sub

    <Fact>
    Public Sub SetNumber_KeepsTheSettingsInPart8_AndWritesInPlaceOnTheNextSave()
        Dim E = WorkFlowEntry.Parse(FW)
        E(0).SetNumber("Left", 30.4)
        E(1).SetNumber("Left", 250)
        E(1).SetValue(2, "Review")
        Dim Text As String = WorkFlowEntry.Compose(E)
        Assert.Equal("Type=Node▲ID=n1▲Name=Start▲a▲b▲c▲d▲e▲NT=起始△NNF=△RID=▲Left=30|" &
                     "Type=Node▲ID=n2▲Name=Review▲a▲b▲c▲d▲e▲NT=普通△NNF=△RID=▲Left=250▲Top=40|" &
                     "Type=Link▲Src=n1▲Dst=n2▲[T].F1 > 3", Text)
        Assert.Equal("NT=普通△NNF=△RID=", Split(Split(Text, "|")(1), "▲")(8))
    End Sub

    <Fact>
    Public Sub StartNode_IsTheNodeOfKind起始_NotAnEarlierOneHandledBy起始()
        Dim Back = WorkFlowEntry.NewNode("b", "Back"), Start = WorkFlowEntry.NewNode("s", "Apply")
        Back.SetSetting(10, "起始")
        Start.SetSetting(0, "起始")
        Assert.Equal("s", WorkFlowEntry.StartNode(WorkFlowEntry.Compose({Back, Start})).GetValue(1))
        Assert.Null(WorkFlowEntry.StartNode(WorkFlowEntry.Compose({Back})))
    End Sub

    <Fact>
    Public Sub NodeSettings_SitWhereTheFlowCodeReadsThem()
        Dim N = WorkFlowEntry.NewNode("n9", "Check")
        N.SetSetting(10, "部门") : N.SetSetting(12, "'d1','d2'") : N.SetSetting(8, "True")
        ' As CreateStartNode, CreateNextNode and ExecNextNode read a node: part 8, setting i, the text after "=".
        Dim P() As String = Split(Split(WorkFlowEntry.Compose({N}), "▲")(8), "△")
        Assert.Equal(19, P.Length)
        Assert.Equal({"部门", "'d1','d2'"}, {Split(P(10), "=")(1), Split(P(12), "=")(1)})
        Assert.True(CBool(Split(P(8), "=")(1)))
        Assert.False(CBool(Split(P(7), "=")(1)) OrElse CBool(Split(P(9), "=")(1)) OrElse CBool(Split(P(15), "=")(1)) OrElse CBool(Split(P(18), "=")(1)))
        Assert.Equal("抢先", Right(P(13), 2))
        Assert.Equal(0, CInt(Split(P(16), "=")(1)))
        ' A shorter stored node takes the missing settings with their keys, keeping its own.
        Dim Old = WorkFlowEntry.Parse(FW)(0)
        Old.SetSetting(10, "上步")
        Assert.Equal({"起始", "上步", "False"}, {Old.GetSetting(0), Old.GetSetting(10), Old.GetSetting(9)})
        Assert.Equal(11, Split(Old.Parts(8), "△").Length)
    End Sub
End Class
