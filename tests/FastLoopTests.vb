Imports System.Windows.Forms
Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters
Imports Xunit

''' <summary>
''' Each test builds a small loop with the module helpers, lets the document solve, and reads
''' parameters back as text, where "{0}: 4" means one branch holding 4.
''' </summary>
Public Class FastLoopTests
    ''' <summary>
    ''' Loads the plug-in once for the class, before any test runs, so its component types resolve
    ''' when documents are built, saved and reopened.
    ''' </summary>
    Shared Sub New()
        LoadPlugin()
    End Sub

    <Fact>
    Public Sub RoundsRunInACopyWithCounterAndEveryStreamLeavingTheOriginalAlone()
        Dim ls As New LoopStart, le As New LoopEnd, other As New GH_AdditionComponent
        Dim document = Chain(ls, le, 1, 2, 1)
        Dim body = document.Objects.OfType(Of GH_AdditionComponent).Single()
        ' Feeding the counter into the second addend makes each round add 0, 1 and 2. With two
        ' iterations (three rounds), the start value 1 ends at 1+0+1+2 = 4.
        Wire(ls.Params.Output(1), body.Params.Input(1))
        ' Adds a second stream, D1, on the start and then on the end, so both keep matching stream
        ' counts.
        ls.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        le.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        document.AddObject(other)
        Enter(ls.Params.Input(2), 0)
        Enter(other.Params.Input(1), 10)
        Wire(ls.Params.Output(3), other.Params.Input(0))
        ' D1 starts at 0 and gains 10 in each of the three rounds, so the end's second output
        ' should read 30.
        Wire(other.Params.Output(0), le.Params.Input(3))

        Assert.Equal(("{0}: 4", "{0}: 30"), (Shown(le.Params.Output(0)), Shown(le.Params.Output(1))))
        ' The objects in the original document still show only the first round (1 + counter 0, and
        ' 0 + 10), and no objects were added to it, so the rounds ran elsewhere.
        Assert.Equal(("{0}: 1", "{0}: 10", 4), (Shown(body.Params.Output(0)), Shown(other.Params.Output(0)), document.Objects.Count))
    End Sub

    <Fact>
    Public Sub ExitEndsAfterItsRoundAndRecordKeepsEveryRound()
        Dim ls As New LoopStart, le As New LoopEnd
        Chain(ls, le, 1, 5, 1)
        ' With the counter on the exit input, round 0 gives 2 without exiting and round 1 gives 3
        ' and exits, so the five iterations stop at 3.
        Wire(ls.Params.Output(1), le.Params.Input(1))
        Assert.Equal("{0}: 3", Shown(le.Params.Output(0)))

        Click(le, "Record data")
        ' With recording on, each finished round becomes its own branch.
        Assert.Equal(("Record", "{0;0}: 2 {1;0}: 3"), (le.Message, Shown(le.Params.Output(0))))
    End Sub

    <Fact>
    Public Sub TimeoutBoxTakesDigitsAndStopsAfterTheRoundThatPassedIt()
        Dim ls As New LoopStart, le As New LoopEnd
        Dim document = Chain(ls, le, 1, 5, 1)
        ' Digits from either row and Backspace pass, while a minus and a digit held with Control
        ' are suppressed.
        Assert.True(KeyPasses(le, Keys.D0) And KeyPasses(le, Keys.NumPad9) And KeyPasses(le, Keys.Back))
        Assert.False(KeyPasses(le, Keys.OemMinus) Or KeyPasses(le, Keys.D1 Or Keys.Control))
        TypeTimeout(le, "300")
        ' The 200 ms buffer on the data wire makes each round take at least that long. About 200
        ' ms have passed after round one and about 400 after round two, which is past 300, so the
        ' loop stops at 1+2 = 3.
        PutBuffer(document, ls.Params.Output(2), document.Objects.OfType(Of GH_AdditionComponent).Single().Params.Input(0), 200)

        Assert.Equal(("{0}: 3", "Timeout value reached"), (Shown(le.Params.Output(0)), Warnings(le)))
        TypeTimeout(le, "1.5")
        DoubleClick(ls)
        ' With "1.5" typed, all six rounds run to 1+6 = 7 and the warning clears.
        Assert.Equal(("{0}: 7", ""), (Shown(le.Params.Output(0)), Warnings(le)))
    End Sub

    <Fact>
    Public Sub DoubleClickOnLoopStartSolvesTheLoopAgain()
        Dim ls As New LoopStart, le As New LoopEnd
        Chain(ls, le, 1, 1, 1)
        Dim solved = 0
        ' Counts how often the end expires, to show that one double-click solves it exactly once.
        AddHandler le.SolutionExpired, Sub() solved += 1

        Assert.Equal(GUI.Canvas.GH_ObjectResponse.Handled, DoubleClick(ls))
        Assert.Equal((1, "{0}: 3"), (solved, Shown(le.Params.Output(0))))
    End Sub

    <Fact>
    Public Sub WrongWiringGivesItsMessage()
        Dim ls As New LoopStart, le As New LoopEnd
        ' Neither component is wired, so each reports the same warning.
        Place(ls, le).NewSolution(False)
        Assert.Equal("Please connect Loop End with Loop Start.", Warnings(ls))
        Assert.Equal("Please connect Loop End with Loop Start.", Warnings(le))

        Dim document = Chain(ls, le, 1, 2, 1)
        Dim twoEnds As New LoopEnd
        document.AddObject(twoEnds)
        ' A second end on the same link output makes the start report that it has more than one
        ' end.
        Wire(ls.Params.Output(0), twoEnds.Params.Input(0))
        DoubleClick(ls)
        Assert.Equal("Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.", Warnings(ls))

        Dim classic As New ClassicLoopEnd, other As New LoopStart
        ' A classic end does not pair with the fast start, and the start reports it.
        Chain(other, classic, 1, 2, 1)
        Assert.Equal("Could not recognize Loop End.", Warnings(other))
        Dim free As New Param_GenericObject, alone As New LoopEnd
        Place(free, alone).NewSolution(False)
        ' A plain parameter on the link input is not recognised as a start.
        Wire(free, alone.Params.Input(0))
        Assert.Equal("Could not recognize Loop Start.", Warnings(alone))

        Dim unequal As New LoopStart, longer As New LoopEnd
        Chain(unequal, longer, 1, 2, 1)
        ' The end now has two streams against the start's one, and both components warn.
        longer.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        DoubleClick(unequal)
        Assert.Equal("Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).", Warnings(longer))
        Assert.Equal("Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).", Warnings(unequal))
    End Sub

    <Fact>
    Public Sub PlusAndMinusKeepStreamsMatchedAndRenumbered()
        Dim ls As New LoopStart, le As New LoopEnd
        ' The start refuses a stream inserted before its iteration input and the removal of its
        ' only stream. The end refuses an insert before its exit input and any edit of its
        ' outputs.
        Assert.False(ls.VariableParameterEdit(GH_ParameterSide.Input, 0, True) Or ls.VariableParameterEdit(GH_ParameterSide.Input, 1, False))
        Assert.False(le.VariableParameterEdit(GH_ParameterSide.Input, 1, True) Or le.VariableParameterEdit(GH_ParameterSide.Output, 0, True))
        ls.VariableParameterEdit(GH_ParameterSide.Input, 1, True)
        ls.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        le.VariableParameterEdit(GH_ParameterSide.Input, 2, True)
        ls.Params.Input(2).NickName = "Y"
        ' Removing the first stream keeps the renamed input "Y" but renumbers the rest and the
        ' outputs, so the start's outputs read D0 D1. The end, with one stream left, reads D0.
        ls.VariableParameterEdit(GH_ParameterSide.Input, 1, False)
        le.VariableParameterEdit(GH_ParameterSide.Input, 2, False)

        Assert.Equal("I Y D1", Names(ls.Params.Input))
        Assert.Equal("> C D0 D1", Names(ls.Params.Output))
        Assert.Equal(("D0", "D0"), (le.Params.Input(2).NickName, le.Params.Output.Single().NickName))
    End Sub

    <Fact>
    Public Sub SavedRecordAndTimeoutComeBackAndTheLoopRunsAgain()
        Dim ls As New LoopStart, le As New LoopEnd
        Dim document = Chain(ls, le, 1, 1, 1)
        Click(le, "Record data")
        TypeTimeout(le, "4000")
        Dim opened = Reopen(document)
        Dim openedEnd = opened.Objects.OfType(Of LoopEnd).Single()
        opened.NewSolution(False)

        ' Recording and the typed timeout are saved in the archive and come back. Solving the
        ' reopened copy records both rounds again.
        Assert.Equal(("Record", "4000"), (openedEnd.Message, MenuItems(openedEnd).OfType(Of GUI.GH_MenuTextBox).Single().Text))
        Assert.Equal("{0;0}: 2 {1;0}: 3", Shown(openedEnd.Params.Output(0)))
    End Sub
End Class
