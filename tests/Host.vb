Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Components

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What a user does in the host stand-in: place, wire, type, click, save and reopen.</summary>
Module Host
    ''' <summary>Loads the plug-in into the host. Its safe-mode icon lives as long as the process,
    ''' so its finalizer, which would talk to a display already closed at exit, is dropped.</summary>
    Sub LoadPlugin()
        Instances.ComponentServer.LoadAssembly(GetType(Anemone.ClassicLoopStart).Assembly.Location)
        GC.SuppressFinalize(InterruptIcon())
    End Sub

    Function InterruptIcon() As NotifyIcon
        Return GetType(Anemone.ClassicLoopStart).Assembly.GetType("Anemone.GlobalSettings").GetProperty("InterruptIcon").GetValue(Nothing)
    End Function

    ''' <summary>Loop Start (count, last input the start) -> Addition (+step) -> Loop End, in a new
    ''' document, solved. The old loops keep count, start and data output at other places.</summary>
    Function Chain(loopStart As GH_Component, loopEnd As GH_Component, start As Object, count As Integer, stepValue As Double,
                   Optional countAt As Integer = 0, Optional startAt As Integer = -1, Optional dataAt As Integer = -1) As GH_Document
        Dim addition As New GH_AdditionComponent
        Dim document = Place(loopStart, addition, loopEnd)
        Enter(loopStart.Params.Input(countAt), count)
        Enter(loopStart.Params.Input(If(startAt < 0, loopStart.Params.Input.Count - 1, startAt)), start)
        Enter(addition.Params.Input(1), stepValue)
        Wire(loopStart.Params.Output(0), loopEnd.Params.Input(0))
        Wire(loopStart.Params.Output(If(dataAt < 0, loopStart.Params.Output.Count - 1, dataAt)), addition.Params.Input(0))
        Wire(addition.Params.Output(0), loopEnd.Params.Input.Last())
        document.NewSolution(False)
        Return document
    End Function

    Function Place(ParamArray objects As IGH_DocumentObject()) As GH_Document
        Dim document As New GH_Document
        For Each obj In objects
            document.AddObject(obj)
        Next
        Return document
    End Function

    ''' <summary>A wire made, or removed, expires its target, as on the canvas.</summary>
    Sub Wire(source As IGH_Param, target As IGH_Param, Optional connect As Boolean = True)
        If connect Then target.AddSource(source) Else target.RemoveSource(source)
        target.ClearData()
        If target.Attributes.Parent Is Nothing Then target.ExpireSolution(True) Else target.Attributes.Parent.DocObject.ExpireSolution(True)
    End Sub

    ''' <summary>A single-threaded Time Buffer of ms put into the wire from source to target.</summary>
    Sub PutBuffer(document As GH_Document, source As IGH_Param, target As IGH_Param, ms As Integer)
        Dim buffer As New Anemone.TimeBuffer
        document.AddObject(buffer)
        Click(buffer, "Multithreaded")
        Enter(buffer.Params.Input(1), ms)
        Wire(source, target, connect:=False)
        Wire(source, buffer.Params.Input(0))
        Wire(buffer.Params.Output(0), target)
    End Sub

    ''' <summary>Values typed into a parameter; the solution follows.</summary>
    Sub Enter(param As Object, ParamArray values As Object())
        param.SetPersistentData(values)
    End Sub

    Function Shown(param As IGH_Param) As String
        Return param.VolatileData.ToString()
    End Function

    Function Names(params As IEnumerable(Of IGH_Param)) As String
        Return String.Join(" ", params.Select(Function(p) p.NickName))
    End Function

    Function Warnings(obj As GH_DocumentObject) As String
        Return String.Join(" ", obj.RuntimeMessages(GH_RuntimeMessageLevel.Warning).Concat(obj.RuntimeMessages(GH_RuntimeMessageLevel.Error)))
    End Function

    Function DoubleClick(obj As GH_Component) As GH_ObjectResponse
        Dim box = DirectCast(obj.Attributes, GH_ComponentAttributes).ContentBox
        Return obj.Attributes.RespondToMouseDoubleClick(Instances.ActiveCanvas, New GH_CanvasMouseEvent(New PointF(box.X + box.Width / 2, box.Y + box.Height / 2)))
    End Function

    Function MenuItems(obj As GH_DocumentObject) As List(Of ToolStripItem)
        Dim found As New List(Of ToolStripItem)
        Dim walk As Action(Of ToolStripItemCollection) =
            Sub(items)
                For Each item As ToolStripItem In items
                    found.Add(item)
                    If TypeOf item Is ToolStripMenuItem Then walk(DirectCast(item, ToolStripMenuItem).DropDownItems)
                Next
            End Sub
        walk(obj.CreateContextMenu().Items)
        Return found
    End Function

    Sub Click(obj As GH_DocumentObject, text As String)
        MenuItems(obj).First(Function(i) i.Text = text).PerformClick()
    End Sub

    Sub TypeTimeout(obj As GH_DocumentObject, text As String)
        MenuItems(obj).OfType(Of GH_MenuTextBox).Single().Text = text
    End Sub

    ''' <summary>Whether the timeout box lets a key through.</summary>
    Function KeyPasses(obj As GH_DocumentObject, key As Keys) As Boolean
        Dim e As New KeyEventArgs(key)
        GetType(ToolStripControlHost).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public) _
            .Invoke(MenuItems(obj).OfType(Of GH_MenuTextBox).Single(), {e})
        Return Not e.SuppressKeyPress
    End Function

    ''' <summary>Answers the next dialog that opens, from a timer on this thread, as a user would.</summary>
    Sub AnswerNextDialog(answer As Action(Of Form))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                If dialog Is Nothing Then Return
                timer.Dispose()
                answer(dialog)
            End Sub
        timer.Start()
    End Sub

    ''' <summary>Saved through the archive and opened again.</summary>
    Function Reopen(document As GH_Document) As GH_Document
        Dim saved As New GH_Archive
        saved.AppendObject(document, "Definition")
        Dim opened As New GH_Archive
        opened.Deserialize_Binary(saved.Serialize_Binary())
        Dim copy As New GH_Document
        opened.ExtractObject(copy, "Definition")
        Return copy
    End Function
End Module
