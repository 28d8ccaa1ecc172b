Imports System.IO
Imports System.Windows.Forms
Imports Anemone
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Xunit

''' <summary>
''' Tests the component that runs a loop saved in a separate .gh file, driving it as a user would,
''' through menus and dialogs.
''' </summary>
Public Class RunLoopTests
    Shared Sub New()
        LoadPlugin()
    End Sub

    ''' <summary>A loop file saved as the host saves: Loop Input -> Addition (D0 + Counter) ->
    ''' Loop Output, D1 passed straight through, and a third stream named hidden.</summary>
    Private Shared Function LoopFile(name As String, Optional exitOnCounter As Boolean = False, Optional bufferMs As Integer = 0, Optional password As String = Nothing) As String
        ' The loop input's outputs are the link, the counter, then D0, D1 and D2. The body adds D0
        ' and the counter into the output's D0.
        Dim input As New LoopInput, body As New GH_AdditionComponent, output As New LoopOutput
        Dim document = Place(input, body, output)
        ' Index 3 and then 4 each add one stream on both sides, giving D1 and D2.
        For Each stream In {3, 4}
            input.VariableParameterEdit(GH_ParameterSide.Output, stream, True)
            output.VariableParameterEdit(GH_ParameterSide.Input, stream, True)
        Next
        ' The "<hidden>" suffix keeps D2 off the running component, whose inputs later read "I D0
        ' D1".
        input.Params.Output(4).NickName = "D2 <hidden>"
        output.Params.Input(4).NickName = "D2 <hidden>"
        Wire(input.Params.Output(0), output.Params.Input(0))
        Wire(input.Params.Output(2), body.Params.Input(0))
        Wire(input.Params.Output(1), body.Params.Input(1))
        Wire(body.Params.Output(0), output.Params.Input(2))
        For Each stream In {3, 4}
            Wire(input.Params.Output(stream), output.Params.Input(stream))
        Next
        ' With the counter on the exit input, the rounds end once the counter is nonzero.
        If exitOnCounter Then Wire(input.Params.Output(1), output.Params.Input(1))
        ' Puts the delay on the body output, so each round takes at least bufferMs.
        If bufferMs > 0 Then PutBuffer(document, body.Params.Output(0), output.Params.Input(2), bufferMs)
        If password IsNot Nothing Then
            Dim lock As New SetPassword
            document.AddObject(lock)
            Enter(lock.Params.Input(0), password)
            ' Solving lets the password component act before the document is saved.
            document.NewSolution(False)
        End If
        Dim archive As New GH_Archive
        archive.AppendObject(document, "Definition")
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name & ".gh")
        ' Writes the binary archive to the temp folder under the given name and returns its path.
        File.WriteAllBytes(path, archive.Serialize_Binary())
        Return path
    End Function

    ''' <summary>Menu "Assign .gh file", the file chosen in the dialog.</summary>
    Private Shared Sub Assign(runLoop As RunLoop, path As String)
        ' The answer is queued before the click because the file dialog is modal. It blocks until
        ' the timer fills in the second combo box and presses Open.
        AnswerNextDialog(Sub(dialog)
                             dialog.Controls.OfType(Of ComboBox)().ElementAt(1).Text = path
                             dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                         End Sub)
        Click(runLoop, "Assign .gh file")
    End Sub

    Private Shared Function Placed(path As String, iterations As Integer, ParamArray streams As Object()) As RunLoop
        Dim runLoop As New RunLoop
        Place(runLoop).NewSolution(False)
        Assign(runLoop, path)
        Enter(runLoop.Params.Input(0), iterations)
        For i = 0 To streams.Length - 1
            ' Stream values go into the inputs after the iteration count, in the order D0, D1.
            Enter(runLoop.Params.Input(i + 1), streams(i))
        Next
        Return runLoop
    End Function

    <Fact>
    Public Sub AssignedFileGivesItsStreamsAndRunsIterationsPlusOneRounds()
        Dim runLoop = Placed(LoopFile("counting"), 3, 1, "a")

        ' The nickname takes the file name, and the hidden stream is missing on both sides.
        Assert.Equal(("counting", "I D0 D1", "D0 D1"), (runLoop.NickName, Names(runLoop.Params.Input), Names(runLoop.Params.Output)))
        ' Three iterations give four rounds with counters 0 to 3, so 1+0+1+2+3 = 7. D1 passes "a"
        ' through unchanged.
        Assert.Equal(("{0}: 7", "{0}: a"), (Shown(runLoop.Params.Output(0)), Shown(runLoop.Params.Output(1))))
    End Sub

    <Fact>
    Public Sub ExitEndsTheRoundsAndRecordKeepsEachWithItsMessage()
        Dim runLoop = Placed(LoopFile("exiting", exitOnCounter:=True), 5, 1)
        ' Round 0 gives 1, and round 1 gives 2 and exits.
        Assert.Equal("{0}: 2", Shown(runLoop.Params.Output(0)))

        Click(runLoop, "Record data")
        Assert.Equal(("Record", "{0;0}: 1 {1;0}: 2"), (runLoop.Message, Shown(runLoop.Params.Output(0))))
        Click(runLoop, "Use timer")
        Assert.Equal("Record & Timer", runLoop.Message)
        Click(runLoop, "Record data")
        ' The message lists whichever of recording and the timer are on.
        Assert.Equal("Timer", runLoop.Message)
    End Sub

    <Fact>
    Public Sub TimeoutBoxTakesDigitsAndStopsTheRounds()
        Dim runLoop = Placed(LoopFile("slow", bufferMs:=200), 5, 1)
        ' Digits from either row and Backspace pass, while Space and a digit held with Alt are
        ' suppressed.
        Assert.True(KeyPasses(runLoop, Keys.D3) And KeyPasses(runLoop, Keys.NumPad0) And KeyPasses(runLoop, Keys.Back))
        Assert.False(KeyPasses(runLoop, Keys.Space) Or KeyPasses(runLoop, Keys.D3 Or Keys.Alt))
        TypeTimeout(runLoop, "300")
        runLoop.ExpireSolution(True)
        ' At 200 ms per round, the second round passes 300 ms, so the loop stops at 1+0+1 = 2 and
        ' warns.
        Assert.Equal(("{0}: 2", "Timeout value reached"), (Shown(runLoop.Params.Output(0)), Warnings(runLoop)))

        TypeTimeout(runLoop, "-")
        Enter(runLoop.Params.Input(0), 2)
        ' With "-" typed, all three rounds run to 1+0+1+2 = 4 and the warning clears.
        Assert.Equal(("{0}: 4", ""), (Shown(runLoop.Params.Output(0)), Warnings(runLoop)))
    End Sub

    <Fact>
    Public Sub TimerRunsOneRoundASolutionAndDoubleClickStartsOver()
        Dim runLoop = Placed(LoopFile("timed"), 2, 1)
        Click(runLoop, "Use timer")
        Dim outputs As New List(Of String)
        For Each solution In Enumerable.Range(0, 4)
            runLoop.ExpireSolution(True)
            outputs.Add(Shown(runLoop.Params.Output(0)))
        Next
        ' With the timer on, each solution runs one round: 1, then 1+1 = 2, then 2+2 = 4. After
        ' the last round, the result stays the same.
        Assert.Equal({"{0}: 1", "{0}: 2", "{0}: 4", "{0}: 4"}, outputs)

        DoubleClick(runLoop)
        runLoop.ExpireSolution(True)
        ' A double-click starts over, so the next solution shows the first round again.
        Assert.Equal("{0}: 1", Shown(runLoop.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub OwnFileIsRefusedAndAFileWithoutEndsWarns()
        Dim path = LoopFile("own")
        Dim runLoop As New RunLoop
        Dim document = Place(runLoop)
        document.NewSolution(False)
        ' The document takes the file being assigned as its own path and is shown on the canvas,
        ' and the component refuses that file with an error.
        document.FilePath = path
        Instances.ActiveCanvas.Document = document
        Assign(runLoop, path)
        Instances.ActiveCanvas.Document = Nothing
        Assert.Contains("Can't load the file which contains the current file, preventing recursive loading.", runLoop.RuntimeMessages(GH_RuntimeMessageLevel.Error))

        Dim empty As New GH_Archive
        empty.AppendObject(Place(New GH_AdditionComponent), "Definition")
        File.WriteAllBytes(path, empty.Serialize_Binary())
        Assign(runLoop, path)
        ' A file without loop inputs and outputs produces only a warning.
        Assert.StartsWith("Can't find Loop Inputs or Loop Ouputs.", Warnings(runLoop))
    End Sub

    <Fact>
    Public Sub SavedRunLoopCarriesItsDefinitionAndSettings()
        Dim path = LoopFile("carried")
        Dim runLoop = Placed(path, 1, 1)
        Click(runLoop, "Record data")
        Click(runLoop, "Use timer")
        TypeTimeout(runLoop, "9000")
        ' The file is deleted before reopening, so the reopened component must carry the
        ' definition in its own saved data.
        File.Delete(path)
        Dim opened = Reopen(runLoop.OnPingDocument())
        Dim openedLoop = opened.Objects.OfType(Of RunLoop).Single()
        opened.NewSolution(False)

        Assert.Equal(("Record & Timer", "9000", "I D0 D1"), (openedLoop.Message, MenuItems(openedLoop).OfType(Of GUI.GH_MenuTextBox).Single().Text, Names(openedLoop.Params.Input)))
        ' With the timer on, the first solution records one round and the next adds the second.
        Assert.Equal("{0;0}: 1", Shown(openedLoop.Params.Output(0)))
        openedLoop.ExpireSolution(True)
        Assert.Equal("{0;0}: 1 {1;0}: 2", Shown(openedLoop.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub EditOpensACopyInTheCanvasBehindItsPassword()
        Dim runLoop = Placed(LoopFile("locked", password:="secret"), 1, 1)
        ' Clearing the canvas makes it visible whether Edit opens anything.
        Instances.ActiveCanvas.Document = Nothing
        AnswerNextDialog(Sub(box)
                             box.Controls.OfType(Of TextBox).First().Text = "guess"
                             box.Controls.OfType(Of Button).First().PerformClick()
                             ' A wrong password is typed and confirmed, then the message that
                             ' follows is dismissed, and the canvas stays empty.
                             AnswerNextDialog(Sub(message) message.Controls.OfType(Of Button).First().PerformClick())
                         End Sub)
        Click(runLoop, "Edit")
        Assert.Null(Instances.ActiveCanvas.Document)

        AnswerNextDialog(Sub(box)
                             box.Controls.OfType(Of TextBox).First().Text = "secret"
                             box.Controls.OfType(Of Button).First().PerformClick()
                         End Sub)
        Click(runLoop, "Edit")
        Dim copy = Instances.ActiveCanvas.Document
        Assert.Contains(copy, Instances.DocumentServer)
        ' The copy is registered with the document server and shown on the canvas, and its counter
        ' output reads 0.
        Assert.Equal("{0}: 0", Shown(copy.Objects.OfType(Of LoopInput).Single().Params.Output(1)))
    End Sub

    <Fact>
    Public Sub ASecondPasswordIsAnError()
        Dim second As New SetPassword
        Dim document = Place(New SetPassword)
        document.AddObject(second)
        ' When a second password component is added, that one reports the error.
        Assert.Equal("There can be only one Password in a definition.", Warnings(second))
    End Sub
End Class
