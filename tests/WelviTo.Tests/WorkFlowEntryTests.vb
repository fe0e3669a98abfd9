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
End Class
