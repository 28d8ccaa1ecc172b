Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Xunit

''' <summary>
''' Checks how the plug-in loads and that both loop generations run the expected number of rounds.
''' </summary>
Public Class LoopTests
    Shared Sub New()
        LoadPlugin()
    End Sub

    <Fact>
    Public Sub PluginLoadDescribesItselfAndGivesAliasesWhereNoneIsSet()
        ' An alias set before loading must survive the load. Loop components without an alias get
        ' "Ane", and the time buffer gets none.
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
        Dim loopEnd As New ClassicLoopEnd
        Chain(New ClassicLoopStart, loopEnd, 2, 4, 0.5)
        ' Repeat 4 runs the body five times: 2 + 5 × 0.5 = 4.5.
        Assert.Equal("{0}: " & (2 + 5 * 0.5), Shown(loopEnd.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub FastLoopRunsIterationsPlusOneRoundsInACopy()
        Dim loopEnd As New LoopEnd
        Chain(New LoopStart, loopEnd, -1, 2, 2)
        ' Two iterations give three rounds: −1 + 3 × 2 = 5.
        Assert.Equal("{0}: " & (-1 + 3 * 2), Shown(loopEnd.Params.Output(0)))
    End Sub
End Class
