' The host's part of a user's session, through the host stand-in: load the plug-in, place a
' classic loop and a fast loop around the host's Addition component (+1 a pass), solve and read
' what each Loop End outputs. Usage: Example.exe [start value] [repeat count]
Imports System.Globalization
Imports System.IO
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Parameters

Module Program
    ' The plug-in's component ids, as saved definitions name them.
    Private ReadOnly ClassicLoopStart As New Guid("2576f657-2f0d-4e3e-9dfb-c79eb4cd13d7")
    Private ReadOnly ClassicLoopEnd As New Guid("15483310-2ce2-48c6-b803-9dee8cb7cc9b")
    Private ReadOnly FastLoopStart As New Guid("7cd2f235-466e-4d30-bd3c-3b9573ac7dda")
    Private ReadOnly FastLoopEnd As New Guid("4e5b891f-3e8d-4b3d-b677-996c63b3ac70")
    Private ReadOnly RunLoop As New Guid("702f9bbb-eff2-4e01-ba87-73ba87b26dc3")
    Private ReadOnly LoopInput As New Guid("35b0046f-7286-4163-b202-9be282c605ea")
    Private ReadOnly LoopOutput As New Guid("211a35b9-f4fd-4cdb-b56d-ebad2f7bc496")

    Function Main(args As String()) As Integer
        Dim start = If(args.Length > 0, Double.Parse(args(0), CultureInfo.InvariantCulture), 1.0)
        Dim count = If(args.Length > 1, Integer.Parse(args(1), CultureInfo.InvariantCulture), 3)

        Dim info = Instances.ComponentServer.LoadAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Anemone.dll"))
        Console.WriteLine("Loaded {0} {1} ({2}), icon {3}x{4}", info.Name, info.Version, info.Id, info.Icon.Width, info.Icon.Height)
        For Each id In {ClassicLoopStart, ClassicLoopEnd, FastLoopStart, FastLoopEnd, RunLoop, LoopInput, LoopOutput}
            Console.WriteLine("Alias of {0}: {1}", Instances.ComponentServer.EmitObject(id).Name, Instances.ComponentServer.GetAlias(id))
        Next

        Console.WriteLine("Classic Loop End, start {0}, repeat {1}: {2}", start, count, SolveLoop(ClassicLoopStart, ClassicLoopEnd, start, count))
        Console.WriteLine("Fast Loop End, start {0}, iterations {1}: {2}", start, count, SolveLoop(FastLoopStart, FastLoopEnd, start, count))
        ' The classic loop showed the plug-in's safe-mode tray icon, which lives until the process
        ' ends; under Mono its finalizer would reach for a display already closed, so it is dropped.
        GC.SuppressFinalize(info.GetType().Assembly.GetType("Anemone.GlobalSettings").GetProperty("InterruptIcon").GetValue(Nothing))
        Return 0
    End Function

    ''' <summary>Loop Start (count, start) -> Addition (+1) -> Loop End, solved in a new document.</summary>
    Private Function SolveLoop(startId As Guid, endId As Guid, start As Double, count As Integer) As String
        Dim document As New GH_Document
        Dim loopStart = DirectCast(Instances.ComponentServer.EmitObject(startId), GH_Component)
        Dim addition As New GH_AdditionComponent
        Dim loopEnd = DirectCast(Instances.ComponentServer.EmitObject(endId), GH_Component)
        For Each obj In {loopStart, addition, loopEnd}
            document.AddObject(obj)
        Next

        DirectCast(loopStart.Params.Input(0), Param_Integer).SetPersistentData(count)
        DirectCast(loopStart.Params.Input.Last(), Param_GenericObject).SetPersistentData(start)
        DirectCast(addition.Params.Input(1), Param_Number).SetPersistentData(1)
        loopEnd.Params.Input(0).AddSource(loopStart.Params.Output(0))
        addition.Params.Input(0).AddSource(loopStart.Params.Output(2))
        loopEnd.Params.Input(2).AddSource(addition.Params.Output(0))

        document.NewSolution(False)
        Return loopEnd.Params.Output(0).VolatileData.ToString()
    End Function
End Module
