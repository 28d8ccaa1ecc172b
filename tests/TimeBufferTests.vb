Imports System.Windows.Forms
Imports Anemone
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Xunit

Public Class TimeBufferTests
    ''' <summary>
    ''' Runs once before any test in this class, so the plugin is loaded before any TimeBuffer is
    ''' created.
    ''' </summary>
    Shared Sub New()
        LoadPlugin()
    End Sub

    <Fact>
    Public Sub SingleThreadedWaitsWhatTheLastSolutionLeftAndPassesTheData()
        Dim buffer As New TimeBuffer
        Dim document = Place(buffer)
        ' The second test sees the waiting message without this click, so the option starts on and
        ' this click turns it off.
        Click(buffer, "Multithreaded")
        Enter(buffer.Params.Input(0), 4, 5)
        Enter(buffer.Params.Input(1), 300)
        Dim watch = Stopwatch.StartNew()
        document.NewSolution(False)
        ' With a 300 ms delay, the lower bound leaves timer slack and the upper bound leaves room
        ' for a slow machine.
        Assert.InRange(watch.ElapsedMilliseconds, 290, 2000)
        Assert.Equal(("{0}: 4, 5", ""), (Shown(buffer.Params.Output(0)), buffer.Message))

        watch.Restart()
        Enter(buffer.Params.Input(0), 6)
        ' The 300 ms have already passed, so this new input must finish well inside one full
        ' delay.
        Assert.InRange(watch.ElapsedMilliseconds, 0, 250)
        Assert.Equal("{0}: 6", Shown(buffer.Params.Output(0)))
    End Sub

    <Fact>
    Public Sub MultithreadedShowsWaitingThenTheWorkerPassesTheDataThroughTheMainWindow()
        Dim handle = Rhino.RhinoApp.MainApplicationWindow.Handle
        Dim buffer As New TimeBuffer
        Dim document = Place(buffer)
        Enter(buffer.Params.Input(0), 7)
        Enter(buffer.Params.Input(1), 200)
        document.NewSolution(False)
        Assert.Equal(("...", ""), (buffer.Message, Shown(buffer.Params.Output(0))))
        Enter(buffer.Params.Input(0), 8)
        Assert.Equal(("...", ""), (buffer.Message, Shown(buffer.Params.Output(0))))

        Dim watch = Stopwatch.StartNew()
        ' Pumping the message loop lets the worker's result reach the component; the 5000 ms cap
        ' ends the loop if the message never changes.
        While buffer.Message = "..." And watch.ElapsedMilliseconds < 5000
            Application.DoEvents()
        End While
        ' Only the newer value 8 comes through; the earlier 7 is not shown.
        Assert.Equal((">>>", "{0}: 8"), (buffer.Message, Shown(buffer.Params.Output(0))))
        Click(buffer, "Multithreaded")
        Dim opened = Reopen(document).Objects.OfType(Of TimeBuffer).Single()
        ' The message clears once the option is off, and the reopened copy keeps the menu item
        ' unchecked.
        Assert.Equal(("", False), (buffer.Message, MenuItems(opened).OfType(Of ToolStripMenuItem).Single(Function(i) i.Text = "Multithreaded").Checked))
    End Sub
End Class
