' Stand-in for the host (Grasshopper): a definition (document) and how it is solved.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel

    Public Class GH_Document
        Implements GH_ISerializable, IDisposable

        Public ReadOnly Property Objects As New List(Of IGH_DocumentObject)
        Public Property FilePath As String
        Public Property IsModified As Boolean
        ''' <summary>How long the last solution took.</summary>
        Public Property ObjectSpan As TimeSpan
        Friend Property SolutionRunning As Boolean

        Public Sub AddObject(obj As IGH_DocumentObject)
            Objects.Add(obj)
            DirectCast(obj, GH_DocumentObject).m_document = Me
            IsModified = True
            DirectCast(obj, GH_DocumentObject).AddedToDocument(Me)
        End Sub

        Private Iterator Function AllParams() As IEnumerable(Of IGH_Param)
            For Each obj In Objects
                Dim component = TryCast(obj, GH_Component)
                If component Is Nothing Then
                    Yield DirectCast(obj, IGH_Param)
                Else
                    For Each param In component.Params.Input.Concat(component.Params.Output)
                        Yield param
                    Next
                End If
            Next
        End Function

        Public Function FindObject(id As Guid, topLevelOnly As Boolean) As IGH_DocumentObject
            Dim found = Objects.FirstOrDefault(Function(o) o.InstanceGuid = id)
            If found Is Nothing AndAlso Not topLevelOnly Then found = AllParams().FirstOrDefault(Function(p) p.InstanceGuid = id)
            Return found
        End Function

        ''' <summary>A copy through the archive: the same InstanceGuids and wires.</summary>
        Public Shared Function DuplicateDocument(document As GH_Document) As GH_Document
            Dim archive As New GH_Archive
            archive.AppendObject(document, "Definition")
            Dim copy As New GH_Document
            archive.ExtractObject(copy, "Definition")
            Return copy
        End Function

        ''' <summary>Rule 3: solves every expired object in document order, pass after pass, until
        ''' none is left expired.</summary>
        Public Sub NewSolution(expireAllObjects As Boolean)
            ' This stub always solves. Grasshopper skips the solution while its shared
            ' GH_Document.EnableSolutions switch is off.
            If expireAllObjects Then ExpireSolution()
            Dim watch = Stopwatch.StartNew()
            SolutionRunning = True
            Try
                While Objects.Any(Function(o) o.Phase = GH_SolutionPhase.Blank)
                    For Each obj In Objects.ToList()
                        If obj.Phase = GH_SolutionPhase.Blank Then DirectCast(obj, GH_DocumentObject).Solve()
                    Next
                End While
            Finally
                SolutionRunning = False
                ObjectSpan = watch.Elapsed
            End Try
            Instances.RedrawCanvas()
        End Sub

        ''' <summary>Rule 5: every object and parameter cleared and Blank; nothing is solved.</summary>
        Public Sub ExpireSolution()
            For Each obj In Objects
                obj.Phase = GH_SolutionPhase.Blank
                DirectCast(obj, GH_DocumentObject).ClearRuntimeMessages()
            Next
            For Each param In AllParams()
                param.ClearData()
            Next
        End Sub

        ''' <summary>Drops the wires read from an archive whose source was not found.</summary>
        Public Sub DestroyProxySources()
            For Each param In AllParams()
                DirectCast(param, GH_DocumentObject).PendingSources.Clear()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each obj In Objects
                DirectCast(obj, GH_DocumentObject).m_document = Nothing
            Next
            Objects.Clear()
        End Sub

        Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            writer.SetInt32("ObjectCount", Objects.Count)
            For i = 0 To Objects.Count - 1
                Dim chunk = writer.CreateChunk("Object", i)
                chunk.SetGuid("ComponentGuid", Objects(i).ComponentGuid)
                Objects(i).Write(chunk)
            Next
            Return True
        End Function

        ''' <summary>Objects come back by ComponentGuid, then the wires by InstanceGuid.</summary>
        Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            For i = 0 To reader.GetInt32("ObjectCount") - 1
                Dim chunk = reader.FindChunk("Object", i)
                Dim obj = Instances.ComponentServer.EmitObject(chunk.GetGuid("ComponentGuid"))
                obj.Read(chunk)
                AddObject(obj)
            Next
            Dim params = AllParams().ToList()
            For Each param In params
                Dim pending = DirectCast(param, GH_DocumentObject).PendingSources
                For Each id In pending.ToList()
                    Dim source = params.FirstOrDefault(Function(p) p.InstanceGuid = id)
                    If source IsNot Nothing Then
                        param.AddSource(source)
                        pending.Remove(id)
                    End If
                Next
            Next
            Return True
        End Function

    End Class

    ''' <summary>The open documents.</summary>
    Public Class GH_DocumentServer
        Implements IEnumerable(Of GH_Document)

        Private ReadOnly m_documents As New List(Of GH_Document)

        Public Sub AddDocument(document As GH_Document)
            m_documents.Add(document)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of GH_Document) Implements IEnumerable(Of GH_Document).GetEnumerator
            Return m_documents.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
