Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters
Imports Xunit

Public Class LoopTests
    Private Shared ReadOnly Plugin As GH_AssemblyInfo = Instances.ComponentServer.LoadAssembly(GetType(ClassicLoopStart).Assembly.Location)

    ''' <summary>Loop Start (count, start) -> Addition (+step) -> Loop End, solved; Loop End's items.</summary>
    Private Shared Function RunLoop(loopStart As GH_Component, loopEnd As GH_Component, start As Double, count As Integer, stepValue As Double) As List(Of Double)
        Dim document As New GH_Document
        Dim addition As New GH_AdditionComponent
        For Each obj In {loopStart, addition, loopEnd}
            document.AddObject(obj)
        Next
        DirectCast(loopStart.Params.Input(0), Param_Integer).SetPersistentData(count)
        DirectCast(loopStart.Params.Input.Last(), Param_GenericObject).SetPersistentData(start)
        DirectCast(addition.Params.Input(1), Param_Number).SetPersistentData(stepValue)
        loopEnd.Params.Input(0).AddSource(loopStart.Params.Output(0))
        addition.Params.Input(0).AddSource(loopStart.Params.Output(2))
        loopEnd.Params.Input(2).AddSource(addition.Params.Output(0))
        document.NewSolution(False)
        Dim data = DirectCast(loopEnd.Params.Output(0), Param_GenericObject).VolatileData
        Return data.Paths.SelectMany(Function(p) data.Branch(p)).Select(Function(g) CDbl(g.RawValue)).ToList()
    End Function

    <Fact>
    Public Sub PluginLoadDescribesItselfAndGivesAliasesWhereNoneIsSet()
        Instances.ComponentServer.SetAlias("Mine", New RunLoop().ComponentGuid)
        Dim info = Instances.ComponentServer.LoadAssembly(GetType(ClassicLoopStart).Assembly.Location)

        Assert.Equal("Anemone", info.Name)
        Assert.Equal("0.4", info.Version)
        Assert.Equal(New Guid("4442bb24-c702-460c-a1e4-fcdd321eb886"), info.Id)
        Assert.Equal(24, info.Icon.Width)
        Assert.Equal("Mine", Instances.ComponentServer.GetAlias(New RunLoop().ComponentGuid))
        For Each loopObject As GH_Component In {New ClassicLoopStart, New ClassicLoopEnd, New LoopStart, New LoopEnd, New LoopInput, New LoopOutput}
            Assert.Equal("Ane", Instances.ComponentServer.GetAlias(loopObject.ComponentGuid))
        Next
        Assert.Equal("", Instances.ComponentServer.GetAlias(New TimeBuffer().ComponentGuid))
    End Sub

    <Fact>
    Public Sub ClassicLoopRunsTheChainRepeatPlusOneTimes()
        Assert.Equal({2.0 + 5 * 0.5}, RunLoop(New ClassicLoopStart, New ClassicLoopEnd, 2, 4, 0.5))
    End Sub

    <Fact>
    Public Sub FastLoopRunsIterationsPlusOneRoundsInACopy()
        Assert.Equal({-1.0 + 3 * 2}, RunLoop(New LoopStart, New LoopEnd, -1, 2, 2))
    End Sub
End Class
