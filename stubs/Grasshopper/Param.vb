' Stand-in for the host (Grasshopper): parameters, which hold data trees and the wires between
' objects.
Imports System.Collections
Imports System.Globalization
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

    Public Interface IGH_Param
        Inherits IGH_DocumentObject
        Property Access As GH_ParamAccess
        Property [Optional] As Boolean
        Property WireDisplay As GH_ParamWireDisplay
        ReadOnly Property Sources As IList(Of IGH_Param)
        ReadOnly Property Recipients As IList(Of IGH_Param)
        ReadOnly Property SourceCount As Integer
        ReadOnly Property VolatileData As IGH_Structure
        Sub ClearData()
        Sub AddVolatileDataList(path As GH_Path, items As IEnumerable)
        Sub AddVolatileDataTree(tree As IGH_Structure)
        Sub AddSource(source As IGH_Param)
        Sub RemoveSource(source As IGH_Param)
    End Interface

    ''' <summary>A parameter whose items are of type T: volatile data (what it holds in this
    ''' solution) and persistent data (what a user typed in, used when it has no sources).</summary>
    Public MustInherit Class GH_Param(Of T As {Class, IGH_Goo})
        Inherits GH_DocumentObject
        Implements IGH_Param

        Private m_data As New GH_Structure(Of T)
        Private ReadOnly m_sources As New List(Of IGH_Param)
        Private ReadOnly m_recipients As New List(Of IGH_Param)

        Protected Sub New(description As GH_InstanceDescription)
            MyBase.New(description.Name, description.NickName, description.Description, description.Category, description.SubCategory)
        End Sub

        Public Property Access As GH_ParamAccess = GH_ParamAccess.item Implements IGH_Param.Access
        Public Property [Optional] As Boolean Implements IGH_Param.Optional
        Public Property WireDisplay As GH_ParamWireDisplay = GH_ParamWireDisplay.default Implements IGH_Param.WireDisplay
        ''' <summary>
        ''' Here every GH_Param carries persistent data and SetPersistentData; in Grasshopper only
        ''' GH_PersistentParam(Of T) has them, while GH_Param(Of T) holds volatile data alone.
        ''' </summary>
        Public ReadOnly Property PersistentData As New GH_Structure(Of T)

        Protected Overridable ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property VolatileData As GH_Structure(Of T)
            Get
                Return m_data
            End Get
        End Property

        Private ReadOnly Property VolatileTree As IGH_Structure Implements IGH_Param.VolatileData
            Get
                Return m_data
            End Get
        End Property

        Public ReadOnly Property Sources As IList(Of IGH_Param) Implements IGH_Param.Sources
            Get
                Return m_sources
            End Get
        End Property

        Public ReadOnly Property Recipients As IList(Of IGH_Param) Implements IGH_Param.Recipients
            Get
                Return m_recipients
            End Get
        End Property

        Public ReadOnly Property SourceCount As Integer Implements IGH_Param.SourceCount
            Get
                Return m_sources.Count
            End Get
        End Property

        Friend Overrides ReadOnly Property OutputParams As IEnumerable(Of IGH_Param)
            Get
                Return {Me}
            End Get
        End Property

        ''' <summary>Host-side setter: the values a user types into the parameter; none clears
        ''' them, leaving no branch.</summary>
        Public Sub SetPersistentData(ParamArray values As Object())
            PersistentData.Clear()
            If values.Length > 0 Then PersistentData.AppendRange(values.Select(AddressOf ToItem), New GH_Path(0))
            ExpireAfterEdit()
        End Sub

        ''' <summary>After a user's edit the parameter collects again: its owner component, or the
        ''' parameter itself when it stands alone, is solved again.</summary>
        Private Sub ExpireAfterEdit()
            If OwnerComponent Is Nothing Then
                ExpireSolution(True)
            Else
                ClearData()
                OwnerComponent.ExpireSolution(True)
            End If
        End Sub

        Private Shared Function ToItem(value As Object) As T
            Return DirectCast(GH_Convert.ToType(value, GetType(T)), T)
        End Function

        Public Sub AddSource(source As IGH_Param) Implements IGH_Param.AddSource
            m_sources.Add(source)
            source.Recipients.Add(Me)
        End Sub

        Public Sub RemoveSource(source As IGH_Param) Implements IGH_Param.RemoveSource
            m_sources.Remove(source)
            source.Recipients.Remove(Me)
        End Sub

#Region "Data"
        Public Sub ClearData() Implements IGH_Param.ClearData
            m_data = New GH_Structure(Of T)
            Phase = GH_SolutionPhase.Blank
        End Sub

        Public Sub AddVolatileDataList(path As GH_Path, items As IEnumerable) Implements IGH_Param.AddVolatileDataList
            m_data.AppendRange(items.Cast(Of Object).Select(AddressOf ToItem), path)
        End Sub

        Public Sub AddVolatileDataTree(tree As IGH_Structure) Implements IGH_Param.AddVolatileDataTree
            For Each path In tree.Paths
                AddVolatileDataList(path, tree.BranchItems(path))
            Next
        End Sub

        ''' <summary>Rule 4: only a Blank parameter collects. It solves the expired owners of its
        ''' sources, then copies their data, or its persistent data when it has no sources.</summary>
        Public Overrides Sub CollectData()
            If Phase <> GH_SolutionPhase.Blank Then Return
            m_data = New GH_Structure(Of T)
            If m_sources.Count = 0 Then m_data.MergeStructure(PersistentData)
            For Each source In m_sources.ToList()
                Dim owner = DirectCast(source, GH_DocumentObject).TopLevelObject
                If owner.Phase = GH_SolutionPhase.Blank Then owner.Solve()
                AddVolatileDataTree(source.VolatileData)
            Next
            Phase = GH_SolutionPhase.Collected
        End Sub

        Public Overrides Sub ComputeData()
            Phase = GH_SolutionPhase.Computed
        End Sub
#End Region

#Region "Attributes and menus"
        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ParamAttributes(Me)
        End Sub

        ''' <summary>
        ''' Only the name, wire display and disconnect entries are added here; Grasshopper's own
        ''' parameter menu also offers entries such as Flatten, Graft, Simplify and Reverse.
        ''' </summary>
        Protected Overrides Sub AppendMenuItems(menu As ToolStripDropDown)
            Menu_AppendObjectName(menu)
            Menu_AppendWireDisplay(menu)
            Menu_AppendDisconnectWires(menu)
            AppendAdditionalMenuItems(menu)
        End Sub

        Public Overridable Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
        End Sub

        Protected Sub Menu_AppendWireDisplay(menu As ToolStripDropDown)
            For Each display As GH_ParamWireDisplay In [Enum].GetValues(GetType(GH_ParamWireDisplay))
                Dim choice = display
                Menu_AppendItem(menu, "Wire display: " & display.ToString(),
                                Sub(sender, e)
                                    WireDisplay = choice
                                    OnDisplayExpired(True)
                                End Sub, True, WireDisplay = display)
            Next
        End Sub

        Protected Sub Menu_AppendDisconnectWires(menu As ToolStripDropDown)
            Menu_AppendItem(menu, "Disconnect",
                            Sub(sender, e)
                                For Each source In m_sources.ToList()
                                    RemoveSource(source)
                                Next
                                ExpireAfterEdit()
                            End Sub, m_sources.Count > 0)
        End Sub
#End Region

#Region "Archive"
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            MyBase.Write(writer)
            writer.SetString("Description", Description)
            writer.SetInt32("Access", Access)
            writer.SetBoolean("Optional", [Optional])
            writer.SetInt32("WireDisplay", WireDisplay)
            ' Items are flattened across all paths and stored as the type name and invariant text
            ' of their raw value, unlike Grasshopper, which writes each item through its own
            ' serialization; so only values that Convert.ChangeType can rebuild from text come
            ' back.
            Dim items = PersistentData.Paths.SelectMany(Function(p) PersistentData.Branch(p)).Where(Function(i) i IsNot Nothing).ToList()
            writer.SetInt32("PersistentCount", items.Count)
            For i = 0 To items.Count - 1
                writer.SetString("PersistentType" & i, items(i).RawValue.GetType().FullName)
                writer.SetString("PersistentValue" & i, Convert.ToString(items(i).RawValue, CultureInfo.InvariantCulture))
            Next
            writer.SetInt32("SourceCount", m_sources.Count)
            For i = 0 To m_sources.Count - 1
                writer.SetGuid("Source" & i, m_sources(i).InstanceGuid)
            Next
            Return True
        End Function

        Public Overrides Function Read(reader As GH_IReader) As Boolean
            MyBase.Read(reader)
            Description = reader.GetString("Description")
            Access = CType(reader.GetInt32("Access"), GH_ParamAccess)
            [Optional] = reader.GetBoolean("Optional")
            WireDisplay = CType(reader.GetInt32("WireDisplay"), GH_ParamWireDisplay)
            PersistentData.Clear()
            For i = 0 To reader.GetInt32("PersistentCount") - 1
                Dim raw = Convert.ChangeType(reader.GetString("PersistentValue" & i), Type.GetType(reader.GetString("PersistentType" & i)), CultureInfo.InvariantCulture)
                ' Every item read back lands on path {0}, so a saved tree with several branches
                ' returns as one branch; Grasshopper's persistent parameters keep each branch's
                ' path.
                PersistentData.Append(ToItem(raw), New GH_Path(0))
            Next
            PendingSources.Clear()
            For i = 0 To reader.GetInt32("SourceCount") - 1
                PendingSources.Add(reader.GetGuid("Source" & i))
            Next
            Return True
        End Function
#End Region

    End Class

End Namespace

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_GenericObject
        Inherits GH_Param(Of IGH_Goo)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Generic Data", "Gen", "Contains a collection of generic data", "Params", "Primitive"))
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d01")
            End Get
        End Property
    End Class

    Public Class Param_Integer
        Inherits GH_Param(Of GH_Integer)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Integer", "Int", "Contains a collection of integer numbers", "Params", "Primitive"))
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d02")
            End Get
        End Property
    End Class

    Public Class Param_Number
        Inherits GH_Param(Of GH_Number)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive"))
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d03")
            End Get
        End Property
    End Class

    Public Class Param_Boolean
        Inherits GH_Param(Of GH_Boolean)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Contains a collection of boolean values", "Params", "Primitive"))
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d04")
            End Get
        End Property
    End Class

    Public Class Param_String
        Inherits GH_Param(Of GH_String)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Text", "Txt", "Contains a collection of text fragments", "Params", "Primitive"))
        End Sub
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d05")
            End Get
        End Property
    End Class

End Namespace
