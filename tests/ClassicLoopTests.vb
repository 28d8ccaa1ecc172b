Imports System.Windows.Forms
Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters
Imports Xunit

''' <summary>
''' The shared constructor runs once before the class is first used, so LoadPlugin has run before
''' any test builds a loop object.
''' </summary>
Public Class ClassicLoopTests
    Shared Sub New()
        LoadPlugin()
    End Sub

    <Fact>
    Public Sub EveryStreamIsFedBackAndATreeKeepsItsPaths()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd, tree As New GH_AdditionComponent
        Dim document = Chain(ls, le, 1, 2, 1)
        document.AddObject(tree)
        Enter(tree.Params.Input(0), 1, 2, 3)
        Enter(tree.Params.Input(1), 0.5)
        ' A stream is inserted at index 3 on both Loop Start and Loop End before the wires below,
        ' which address Input(3) and Output(3) on these objects, so that slot must exist on each
        ' side first.
        ls.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        le.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        Wire(tree.Params.Output(0), ls.Params.Input(3))
        Wire(ls.Params.Output(3), le.Params.Input(3))
        DoubleClick(ls)

        ' After the run with Chain given 1, 2, 1, Loop End's output 0 is expected to read 4, and
        ' output 1 the sums 1+0.5, 2+0.5 and 3+0.5, each on its own path {0}, {1} and {2}.
        Assert.Equal("{0}: 4", Shown(le.Params.Output(0)))
        Assert.Equal("{0}: 1.5 {1}: 2.5 {2}: 3.5", Shown(le.Params.Output(1)))
        Assert.Equal("{0}: 2", Shown(ls.Params.Output(1)))
    End Sub

    <Fact>
    Public Sub ExitStopsOnThePassItTurnsTrueAndKeepsItsData()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Dim document = Chain(ls, le, 1, 5, 1)
        ' With Loop Start's output 1 wired into Loop End's input 1 and Chain given 1, 5, 1, the
        ' run is expected to leave 3 on Loop End's output 0 and 1 on Loop Start's output 1.
        Wire(ls.Params.Output(1), le.Params.Input(1))
        DoubleClick(ls)

        Assert.Equal("{0}: 3", Shown(le.Params.Output(0)))
        Assert.Equal("{0}: 1", Shown(ls.Params.Output(1)))
    End Sub

    <Fact>
    Public Sub OutputAfterTheLastAndRecordFollowTheMessage()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Chain(ls, le, 1, 2, 1)
        Dim duringLoop As New List(Of String)
        ' Each time Loop Start expires, the handler records what Loop End's output 0 shows at that
        ' moment, so duringLoop captures the visible output pass by pass.
        AddHandler ls.SolutionExpired, Sub() duringLoop.Add(Shown(le.Params.Output(0)))
        Click(le, "Record data")
        ' The message follows the two toggles: Record alone gives "Constant & Record" and adding
        ' "Output after the last" gives "Last & Record"; turning them off again in that order
        ' gives "Output last", then "Constant output".
        Assert.Equal("Constant & Record", le.Message)
        Click(le, "Output after the last")
        Assert.Equal("Last & Record", le.Message)
        duringLoop.Clear()
        DoubleClick(ls)

        ' With both modes on, the first expiry still shows the earlier result 4 and the next two
        ' show nothing; the final output is the record, one branch per pass, {0;0} to {2;0}.
        Assert.Equal({"{0}: 4", "", ""}, duringLoop)
        Assert.Equal("{0;0}: 2 {1;0}: 3 {2;0}: 4", Shown(le.Params.Output(0)))
        Click(le, "Record data")
        Assert.Equal("Output last", le.Message)
        Click(le, "Output after the last")
        Assert.Equal("Constant output", le.Message)
        duringLoop.Clear()
        DoubleClick(ls)
        ' With both modes off, the first expiry shows the previous record and the next two show
        ' the passing values 2 and 3.
        Assert.Equal({"{0;0}: 2 {1;0}: 3 {2;0}: 4", "{0}: 2", "{0}: 3"}, duringLoop)

        Click(le, "Record data")
        DoubleClick(ls)
        Click(le, "Record data")
        Click(le, "Record data")
        Enter(ls.Params.Input(0), 3)
        ' Record is switched on for a run, then off and on again; entering 3 into Loop Start's
        ' input 0 is then expected to leave only the paths {2;0} and {3;0}, holding 4 and 5.
        Assert.Equal("{2;0}: 4 {3;0}: 5", Shown(le.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub TimeoutBoxTakesDigitsAndALongPassPausesTheLoop()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Dim document = Chain(ls, le, 1, 2, 1)
        ' And and Or do not short-circuit in Visual Basic, so every KeyPasses call runs; digits
        ' from both key rows and Backspace are expected to pass, a letter and a Shift-held digit
        ' not.
        Assert.True(KeyPasses(le, Keys.D7) And KeyPasses(le, Keys.NumPad3) And KeyPasses(le, Keys.Back))
        Assert.False(KeyPasses(le, Keys.A) Or KeyPasses(le, Keys.D7 Or Keys.Shift))
        ' PutBuffer receives the document, the source of Loop End's input 2, that input and 60;
        ' with the timeout box then set to 20, the run is expected to end with the timeout warning
        ' and the nickname "Loop Paused".
        PutBuffer(document, le.Params.Input(2).Sources(0), le.Params.Input(2), 60)
        TypeTimeout(le, "20")
        document.NewSolution(False)
        DoubleClick(ls)

        Assert.Equal("Timeout value reached", Warnings(le))
        Assert.Equal("Loop Paused", le.NickName)
        ' "2O" ends in the letter O, not a zero; after it is typed and Loop End is double-clicked,
        ' the output is expected to read 4 and the nickname to return to "Loop End".
        TypeTimeout(le, "2O")
        DoubleClick(le)
        Assert.Equal("{0}: 4", Shown(le.Params.Output(0)))
        Assert.Equal("Loop End", le.NickName)
    End Sub

    <Fact>
    Public Sub PauseHoldsDataRerunAndUpstreamChangesRestartRepeatContinues()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd, start As New Param_Number
        Dim document = Chain(ls, le, 1, 0, 1)
        document.AddObject(start)
        Wire(start, ls.Params.Input(2))
        Enter(start, 1)
        ' Entering 1 into the standalone Number parameter wired to Loop Start's input 2 is
        ' expected to give 2 on Loop End's output 0 without any double-click.
        Assert.Equal("{0}: 2", Shown(le.Params.Output(0)))

        DoubleClick(le)
        Enter(ls.Params.Input(0), 3)
        ' After one double-click on Loop End, entering 3 into Loop Start's input 0 leaves the
        ' nickname "Loop Paused" and the output still at 2; a second double-click then gives 5.
        Assert.Equal(("Loop Paused", "{0}: 2"), (le.NickName, Shown(le.Params.Output(0))))
        DoubleClick(le)
        Assert.Equal("{0}: 5", Shown(le.Params.Output(0)))
        Enter(ls.Params.Input(0), 5)
        Assert.Equal("{0}: 7", Shown(le.Params.Output(0)))
        Enter(start, 10)
        ' Without further clicks, entering 5 into input 0 gives 7 and entering 10 into the Number
        ' parameter gives 16; double-clicking Loop Start afterwards leaves 16.
        Assert.Equal("{0}: 16", Shown(le.Params.Output(0)))
        DoubleClick(ls)
        Assert.Equal("{0}: 16", Shown(le.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub WrongWiringGivesItsMessageAndNoData()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Place(ls, le).NewSolution(False)
        ' Placed but never chained, both objects are expected to carry the same connection
        ' warning.
        Assert.Equal("Please connect Loop End with Loop Start.", Warnings(ls))
        Assert.Equal("Please connect Loop End with Loop Start.", Warnings(le))

        Dim twoEnds As New ClassicLoopEnd
        Dim document = Chain(ls, le, 1, 2, 1)
        document.AddObject(twoEnds)
        ' A second ClassicLoopEnd fed from Loop Start's output 0 is expected to make Loop Start
        ' warn and leave its output 2 empty.
        Wire(ls.Params.Output(0), twoEnds.Params.Input(0))
        DoubleClick(ls)
        Assert.Equal("Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.", Warnings(ls))
        Assert.Equal("", Shown(ls.Params.Output(2)))

        Dim fast As New LoopEnd, other As New ClassicLoopStart
        Chain(other, fast, 1, 2, 1)
        ' A LoopEnd chained to a ClassicLoopStart is expected to give the start the "Could not
        ' recognize" warning.
        Assert.Equal("Could not recognize Loop End.", Warnings(other))

        Dim unequal As New ClassicLoopStart, longer As New ClassicLoopEnd
        document = Chain(unequal, longer, 1, 2, 1)
        ' Only Loop End gets the extra stream, so the counts differ; both objects are expected to
        ' warn, and Loop Start's output 2 stays empty.
        longer.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        DoubleClick(unequal)
        Assert.Equal("Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).", Warnings(longer))
        Assert.Equal("Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).", Warnings(unequal))
        Assert.Equal("", Shown(unequal.Params.Output(2)))

        Dim free As New Param_GenericObject, alone As New ClassicLoopEnd
        Place(free, alone).NewSolution(False)
        Wire(free, alone.Params.Input(0))
        ' A ClassicLoopEnd fed only by a generic parameter, with no Loop Start, is expected to
        ' finish Computed with no warning.
        Assert.Equal(("", GH_SolutionPhase.Computed), (Warnings(alone), alone.Phase))
    End Sub

    <Fact>
    Public Sub PlusAndMinusKeepStreamsMatchedAndRenumbered()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Dim document = Chain(ls, le, 1, 2, 1)
        ' Inserting at Loop Start's input 1, editing Loop End's outputs and removing Loop End's
        ' input 2 are all expected to be refused and return False.
        Assert.False(ls.VariableParameterEdit(GH_ParameterSide.Input, 1, True))
        Assert.False(le.VariableParameterEdit(GH_ParameterSide.Output, 0, True))
        Assert.False(le.VariableParameterEdit(GH_ParameterSide.Input, 2, False))
        ls.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        ls.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        le.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        le.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        ls.Params.Input(3).NickName = "X"
        ' True inserts and False removes: after two inserts and one removal at index 2, one extra
        ' stream remains; the input renamed X keeps its name, while the other stream inputs are
        ' renumbered, giving N T X D1.
        ls.VariableParameterEdit(GH_ParameterSide.Input, 2, False)

        Assert.Equal("N T X D1", Names(ls.Params.Input))
        Assert.Equal("> C D0 D1", Names(ls.Params.Output))
        Assert.Equal("D0 D1 D2", Names(le.Params.Output))
        Dim passes = 0
        AddHandler ls.SolutionExpired, Sub() passes += 1
        le.VariableParameterEdit(GH_ParameterSide.Input, 2, False)
        ' Removing a Loop End stream is expected to expire Loop Start exactly twice, leaving the
        ' stream inputs from index 2 named D0 D1.
        Assert.Equal(2, passes)
        Assert.Equal("D0 D1", Names(le.Params.Input.Skip(2)))
        DoubleClick(ls)
        Assert.Equal("{0}: 4", Shown(le.Params.Output(1)))
    End Sub

    <Fact>
    Public Sub SavedModesPauseAndTimeoutComeBackAndTheLoopRunsAgain()
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd
        Dim document = Chain(ls, le, 1, 2, 1)
        Click(le, "Record data")
        TypeTimeout(le, "5000")
        DoubleClick(le)
        ' Reopen gives a new document whose single ClassicLoopEnd is expected to keep the Record
        ' message, the paused nickname and 5000 in its menu text box.
        Dim opened = Reopen(document)
        Dim openedEnd = opened.Objects.OfType(Of ClassicLoopEnd).Single()

        Assert.Equal(("Constant & Record", "Loop Paused", "5000"), (openedEnd.Message, openedEnd.NickName, MenuItems(openedEnd).OfType(Of GUI.GH_MenuTextBox).Single().Text))
        ' One double-click and a new solution then rebuild the three-pass record {0;0} to {2;0}.
        DoubleClick(openedEnd)
        opened.NewSolution(False)
        Assert.Equal("{0;0}: 2 {1;0}: 3 {2;0}: 4", Shown(openedEnd.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub SafeModeIconShowsWhileLoopingAndItsDoubleClickPausesEveryLoopEnd()
        Dim icon = InterruptIcon()
        ' The icon is hidden first, so the next assertion depends only on the chain built with 1,
        ' 0, 1, which is expected to leave it hidden, while the chain with 1, 2, 1 shows it.
        icon.Visible = False
        Dim ls As New ClassicLoopStart, le As New ClassicLoopEnd, otherEnd As New ClassicLoopEnd
        Dim other = Chain(New ClassicLoopStart, otherEnd, 1, 0, 1)
        Assert.False(icon.Visible)
        Dim document = Chain(ls, le, 1, 2, 1)
        Assert.True(icon.Visible)
        Instances.DocumentServer.AddDocument(document)
        Instances.DocumentServer.AddDocument(other)
        ' NotifyIcon.OnDoubleClick is protected, so reflection invokes it to raise the icon's
        ' DoubleClick; every Loop End in both added documents is then expected to read "Loop
        ' Paused".
        GetType(NotifyIcon).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(icon, {EventArgs.Empty})

        Assert.Equal(("Loop Paused", "Loop Paused"), (le.NickName, otherEnd.NickName))
        DoubleClick(ls)
        Assert.Equal("{0}: 4", Shown(le.Params.Output(0)))
    End Sub
End Class
