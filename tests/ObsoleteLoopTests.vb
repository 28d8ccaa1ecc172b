Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Xunit

''' <summary>
''' Covers the older loop start and end generations, whose inputs are laid out differently from the
''' current ones.
''' </summary>
Public Class ObsoleteLoopTests
    Shared Sub New()
        LoadPlugin()
    End Sub

    ''' <summary>
    ''' Version 01 takes its start value at input 0 and its count at input 1, and sends data out of
    ''' output 1.
    ''' </summary>
    Private Shared Function Chain01(ls As loopStart_OBSOLETE_01, le As loopEnd_OBSOLETE_01, start As Object, count As Integer) As GH_Document
        Return Chain(ls, le, start, count, 1, countAt:=1, startAt:=0, dataAt:=1)
    End Function

    ''' <summary>
    ''' Version 02 takes its count at input 1 and its start value on the last input.
    ''' </summary>
    Private Shared Function Chain02(ls As loopStart_OBSOLETE_02, le As loopEnd_OBSOLETE_02, start As Object, count As Integer) As GH_Document
        Return Chain(ls, le, start, count, 1, countAt:=1)
    End Function

    <Fact>
    Public Sub Version01EndFeedsTheFourthInputUntilTheCount()
        Dim ls As New loopStart_OBSOLETE_01, le As New loopEnd_OBSOLETE_01
        Chain01(ls, le, 1, 3)

        ' Count 3 gives four rounds, 1 + 4 = 5, and leaves the counter output at 3.
        Assert.Equal(("{0}: 5", "{0}: 3"), (Shown(le.Params.Output(0)), Shown(ls.Params.Output(2))))
        ' The end writes each round's value back into the start's fourth input, which keeps the
        ' final 5 and is left collected.
        Assert.Equal(("{0}: 5", GH_SolutionPhase.Collected), (Shown(ls.Params.Input(3)), ls.Params.Input(3).Phase))
    End Sub

    <Fact>
    Public Sub Version01ModesRestartsAndSavedState()
        Dim ls As New loopStart_OBSOLETE_01, le As New loopEnd_OBSOLETE_01, start As New Param_Number
        Dim document = Chain01(ls, le, 1, 3)
        Click(le, "Record data")
        Click(le, "Output after the last")
        Dim during As New List(Of String)
        ' Records the end's output each time the start expires during the rerun.
        AddHandler ls.SolutionExpired, Sub() during.Add(Shown(le.Params.Output(0)))
        DoubleClick(ls)
        ' In "Output after the last" mode the output is emptied while rounds run and filled only
        ' at the end. After the old 5, the next three expirations therefore see nothing.
        Assert.Equal({"{0}: 5", "", "", ""}, during)
        Assert.Equal(("Last & Record", "{0;0}: 2 {1;0}: 3 {2;0}: 4 {3;0}: 5"), (le.Message, Shown(le.Params.Output(0))))

        Enter(ls.Params.Input(1), 1)
        document.AddObject(start)
        Wire(start, ls.Params.Input(0))
        Enter(start, 10)
        ' Count 1 now gives two recorded rounds from the new start value 10: 11 and 12.
        Assert.Equal("{0;0}: 11 {1;0}: 12", Shown(le.Params.Output(0)))
        Dim opened = Reopen(document)
        Dim openedEnd = opened.Objects.OfType(Of loopEnd_OBSOLETE_01).Single()
        opened.NewSolution(False)
        ' Both modes and the recorded data survive saving, and the reopened copy solves to the
        ' same two branches.
        Assert.Equal(("Last & Record", "{0;0}: 11 {1;0}: 12"), (openedEnd.Message, Shown(openedEnd.Params.Output(0))))
    End Sub

    <Fact>
    Public Sub Version02RepeatExitRecordPauseAndResume()
        Dim ls As New loopStart_OBSOLETE_02, le As New loopEnd_OBSOLETE_02
        Chain02(ls, le, 1, 3)
        ' The counter output's name shows the count.
        Assert.Equal(("{0}: 5", "3"), (Shown(le.Params.Output(0)), ls.Params.Output(1).NickName))
        Wire(ls.Params.Output(1), le.Params.Input(1))
        DoubleClick(ls)
        ' With the counter on the exit input, the loop stops after its second round, at 3.
        Assert.Equal("{0}: 3", Shown(le.Params.Output(0)))

        Wire(ls.Params.Output(1), le.Params.Input(1), connect:=False)
        Click(le, "Record data")
        DoubleClick(ls)
        ' A double-click on the end pauses it and renames it, and changing the count while paused
        ' does not rerun the loop.
        DoubleClick(le)
        Enter(ls.Params.Input(1), 5)
        Assert.Equal(("Loop Paused", "{0;0}: 2 {1;0}: 3 {2;0}: 4 {3;0}: 5"), (le.NickName, Shown(le.Params.Output(0))))
        DoubleClick(le)
        ' Resuming reruns with count 5, recording six rounds from 2 to 7.
        Assert.Equal(("Loop End", "{0;0}: 2 {1;0}: 3 {2;0}: 4 {3;0}: 5 {4;0}: 6 {5;0}: 7"), (le.NickName, Shown(le.Params.Output(0))))
    End Sub

    <Fact>
    Public Sub Version02RerunWhilePausedWaitsForTheResume()
        Dim ls As New loopStart_OBSOLETE_02, le As New loopEnd_OBSOLETE_02
        Chain02(ls, le, 1, 3)
        DoubleClick(le)
        Dim expired = 0
        AddHandler ls.SolutionExpired, Sub()
                                           expired += 1
                                           ' If the rerun went on while paused, the 50th expiry
                                           ' would resume it. The counter stays at 1, so the rerun
                                           ' waits.
                                           If expired = 50 Then DoubleClick(le)
                                       End Sub
        DoubleClick(ls)
        Assert.Equal((1, "Loop Paused", "{0}: 5"), (expired, le.NickName, Shown(le.Params.Output(0))))
        DoubleClick(le)
        ' Resuming restores the name, and the result stays at 5.
        Assert.Equal(("Loop End", "{0}: 5"), (le.NickName, Shown(le.Params.Output(0))))
    End Sub

    <Fact>
    Public Sub Version02PlusAndMinusWorkOnTheLastStreamAndWrongWiringWarns()
        Dim ls As New loopStart_OBSOLETE_02, le As New loopEnd_OBSOLETE_02
        Dim document = Chain02(ls, le, 1, 2)
        ' A stream can only be inserted after the last one. The end then warns about unequal
        ' streams until it gets one as well.
        Assert.False(ls.VariableParameterEdit(GH_ParameterSide.Input, 3, True))
        Assert.True(ls.VariableParameterEdit(GH_ParameterSide.Input, 4, True))
        Assert.Equal("Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).", Warnings(le))
        le.VariableParameterEdit(GH_ParameterSide.Input, 3, True)
        ' Input 0 is skipped, and the counter output is named after the count, 2.
        Assert.Equal(("N T D0 D1", "2 D0 D1", "<<< E D0 D1", "D0 D1"), (Names(ls.Params.Input.Skip(1)), Names(ls.Params.Output.Skip(1)), Names(le.Params.Input), Names(le.Params.Output)))
        Wire(ls.Params.Output(3), le.Params.Input(3))
        Enter(ls.Params.Input(4), "a")
        DoubleClick(ls)
        Assert.Equal(("{0}: 4", "{0}: a"), (Shown(le.Params.Output(0)), Shown(le.Params.Output(1))))
        ' Emptying D0's start value does not disturb D1, which still carries "a".
        Enter(ls.Params.Input(3))
        DoubleClick(ls)
        Assert.Equal("{0}: a", Shown(le.Params.Output(1)))

        ' The end's first stream cannot be removed, but removing the last stream from both
        ' components works.
        Assert.False(le.VariableParameterEdit(GH_ParameterSide.Input, 2, False))
        Assert.True(ls.VariableParameterEdit(GH_ParameterSide.Input, 4, False) And le.VariableParameterEdit(GH_ParameterSide.Input, 3, False))
        Assert.Equal(("2 D0", "D0"), (Names(ls.Params.Output.Skip(1)), Names(le.Params.Output)))
        Dim twoEnds As New loopEnd_OBSOLETE_02
        document.AddObject(twoEnds)
        Wire(ls.Params.Output(0), twoEnds.Params.Input(0))
        DoubleClick(ls)
        Assert.Equal("Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.", Warnings(ls))
        Dim lone As New loopEnd_OBSOLETE_02
        Place(lone).NewSolution(False)
        Assert.Equal("Please connect Loop End with Loop Start.", Warnings(lone))
    End Sub

    <Fact>
    Public Sub Version02SavedPauseAndModeComeBackAndRunAgain()
        Dim ls As New loopStart_OBSOLETE_02, le As New loopEnd_OBSOLETE_02
        Dim document = Chain02(ls, le, 1, 1)
        Click(le, "Output after the last")
        DoubleClick(le)
        Dim opened = Reopen(document)
        Dim openedEnd = opened.Objects.OfType(Of loopEnd_OBSOLETE_02).Single()

        ' Mode and pause are stored with the end. Resuming and solving gives 1 + 2 = 3.
        Assert.Equal(("Output last", "Loop Paused"), (openedEnd.Message, openedEnd.NickName))
        DoubleClick(openedEnd)
        opened.NewSolution(False)
        Assert.Equal("{0}: 3", Shown(openedEnd.Params.Output(0)))
    End Sub
End Class
