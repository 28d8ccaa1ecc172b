' Stand-in for the host (Grasshopper): components, their parameter lists and the data access
' that SolveInstance works through.
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' Fewer members than Grasshopper's IGH_DataAccess, which also has GetDataList among others;
    ''' here a list input is read through GetDataTree or item by item with GetData.
    ''' </summary>
    Public Interface IGH_DataAccess
        Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean
        Function GetDataTree(Of T As {Class, IGH_Goo})(index As Integer, ByRef tree As GH_Structure(Of T)) As Boolean
        Function SetData(index As Integer, data As Object) As Boolean
        Function SetDataList(index As Integer, data As IEnumerable) As Boolean
        Function SetDataTree(index As Integer, tree As IGH_Structure) As Boolean
    End Interface

    Public MustInherit Class GH_Component
        Inherits GH_DocumentObject

        Protected Sub New(name As String, nickname As String, description As String, category As String, subcategory As String)
            MyBase.New(name, nickname, description, category, subcategory)
            Params = New GH_ComponentParamServer(Me)
            RegisterInputParams(New GH_InputParamManager(Me))
            RegisterOutputParams(New GH_OutputParamManager(Me))
        End Sub

        Public ReadOnly Property Params As GH_ComponentParamServer
        Public Property Message As String

        Protected Overridable ReadOnly Property Internal_Icon_24x24 As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Protected MustOverride Sub RegisterInputParams(pManager As GH_InputParamManager)
        Protected MustOverride Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        Protected MustOverride Sub SolveInstance(DA As IGH_DataAccess)

        Protected Overridable Sub BeforeSolveInstance()
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ComponentAttributes(Me)
        End Sub

        Friend Overrides ReadOnly Property OutputParams As IEnumerable(Of IGH_Param)
            Get
                Return Params.Output
            End Get
        End Property

#Region "Solution"
        Public Overrides Sub CollectData()
            For Each inputParam In Params.Input.ToList()
                DirectCast(inputParam, GH_DocumentObject).CollectData()
            Next
        End Sub

        ''' <summary>Runs SolveInstance once an iteration. Rule 2: a component expired while it
        ''' computes stays Blank, so the next pass solves it again.</summary>
        Public Overrides Sub ComputeData()
            Phase = GH_SolutionPhase.Computing
            For Each output In Params.Output
                output.ClearData()
            Next
            ' Only this hook runs before the iterations; Grasshopper's component also calls
            ' AfterSolveInstance once they finish, which this stub has no member for.
            BeforeSolveInstance()
            ' The count of SolveInstance calls is the most items on any item input or the most
            ' branches on any list input, with tree inputs ignored and at least 1. For example, an
            ' item input with 3 items beside a list input of 2 branches gives 3. An input with no
            ' data still gives one call here, where Grasshopper would not solve the component and
            ' would warn about the missing input.
            Dim iterations = 1
            For Each inputParam In Params.Input
                If inputParam.Access = GH_ParamAccess.item Then iterations = Math.Max(iterations, inputParam.VolatileData.DataCount)
                If inputParam.Access = GH_ParamAccess.list Then iterations = Math.Max(iterations, inputParam.VolatileData.PathCount)
            Next
            For i = 0 To iterations - 1
                Try
                    SolveInstance(New GH_DataAccess(Me, i))
                Catch ex As Exception
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
                End Try
            Next
            If Phase = GH_SolutionPhase.Computing Then
                Phase = GH_SolutionPhase.Computed
                For Each output In Params.Output
                    output.Phase = GH_SolutionPhase.Computed
                Next
            End If
        End Sub
#End Region

#Region "Variable parameters"
        ''' <summary>The host's "+" (insert) and "-" (remove) on a side of a variable component.</summary>
        Public Function VariableParameterEdit(side As GH_ParameterSide, index As Integer, insert As Boolean) As Boolean
            Dim variable = TryCast(Me, IGH_VariableParameterComponent)
            If variable Is Nothing Then Return False
            Dim list = If(side = GH_ParameterSide.Input, Params.Input, Params.Output)
            If insert Then
                If Not variable.CanInsertParameter(side, index) Then Return False
                Dim param = variable.CreateParameter(side, index)
                If side = GH_ParameterSide.Input Then Params.RegisterInputParam(param, index) Else Params.RegisterOutputParam(param, index)
            Else
                If Not variable.CanRemoveParameter(side, index) Then Return False
                Dim param = list(index)
                If Not variable.DestroyParameter(side, index) Then Return False
                If side = GH_ParameterSide.Input Then Params.UnregisterInputParameter(param) Else Params.UnregisterOutputParameter(param)
            End If
            variable.VariableParameterMaintenance()
            Params.OnParametersChanged()
            ExpireSolution(True)
            Return True
        End Function
#End Region

#Region "Menus"
        ''' <summary>
        ''' Adds only the name box and the component's own items, where Grasshopper's component menu
        ''' also carries its standard entries such as Preview, Enabled and Bake.
        ''' </summary>
        Protected Overrides Sub AppendMenuItems(menu As ToolStripDropDown)
            Menu_AppendObjectName(menu)
            AppendAdditionalComponentMenuItems(menu)
        End Sub

        Protected Overridable Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        End Sub
#End Region

#Region "Archive"
        ''' <summary>Keeps the parameters too, each under its kind, so lists that differ from the
        ''' constructor's come back.</summary>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            MyBase.Write(writer)
            WriteParams(writer, "Input", Params.Input)
            WriteParams(writer, "Output", Params.Output)
            Return True
        End Function

        Private Shared Sub WriteParams(writer As GH_IWriter, name As String, list As List(Of IGH_Param))
            writer.SetInt32(name & "Count", list.Count)
            For i = 0 To list.Count - 1
                Dim chunk = writer.CreateChunk(name, i)
                chunk.SetGuid("ComponentGuid", list(i).ComponentGuid)
                list(i).Write(chunk)
            Next
        End Sub

        Public Overrides Function Read(reader As GH_IReader) As Boolean
            MyBase.Read(reader)
            ReadParams(reader, "Input", Params.Input)
            ReadParams(reader, "Output", Params.Output)
            Return True
        End Function

        Private Sub ReadParams(reader As GH_IReader, name As String, list As List(Of IGH_Param))
            Dim count = reader.GetInt32(name & "Count")
            For i = 0 To count - 1
                Dim chunk = reader.FindChunk(name, i)
                Dim kind = chunk.GetGuid("ComponentGuid")
                If i >= list.Count OrElse list(i).ComponentGuid <> kind Then
                    If i < list.Count Then Params.Unregister(list, list(i), True)
                    Params.Register(list, DirectCast(Instances.ComponentServer.EmitObject(kind), IGH_Param), i)
                End If
                list(i).Read(chunk)
            Next
            While list.Count > count
                Params.Unregister(list, list(count), True)
            End While
        End Sub
#End Region

        ''' <summary>Parameter registration for RegisterInputParams and RegisterOutputParams.</summary>
        Public MustInherit Class GH_ParamManager
            Private ReadOnly m_owner As GH_Component
            Private ReadOnly m_list As List(Of IGH_Param)

            Friend Sub New(owner As GH_Component, list As List(Of IGH_Param))
                m_owner = owner
                m_list = list
            End Sub

            Default Public ReadOnly Property Item(index As Integer) As IGH_Param
                Get
                    Return m_list(index)
                End Get
            End Property

            Public Function Param(index As Integer) As IGH_Param
                Return m_list(index)
            End Function

            Public Function AddParameter(param As IGH_Param) As Integer
                m_owner.Params.Register(m_list, param, m_list.Count)
                Return m_list.Count - 1
            End Function

            Public Function AddParameter(param As IGH_Param, name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                param.Name = name
                param.NickName = nickname
                param.Description = description
                param.Access = access
                Return AddParameter(param)
            End Function

            Public Function AddGenericParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return AddParameter(New Param_GenericObject, name, nickname, description, access)
            End Function

            Public Function AddIntegerParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return AddParameter(New Param_Integer, name, nickname, description, access)
            End Function

            Public Function AddIntegerParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, [default] As Integer) As Integer
                Dim param As New Param_Integer
                param.PersistentData.Append(New GH_Integer([default]), New GH_Path(0))
                Return AddParameter(param, name, nickname, description, access)
            End Function

            Public Function AddBooleanParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, [default] As Boolean) As Integer
                Dim param As New Param_Boolean
                param.PersistentData.Append(New GH_Boolean([default]), New GH_Path(0))
                Return AddParameter(param, name, nickname, description, access)
            End Function

            Public Function AddTextParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return AddParameter(New Param_String, name, nickname, description, access)
            End Function
        End Class

        Public Class GH_InputParamManager
            Inherits GH_ParamManager
            Friend Sub New(owner As GH_Component)
                MyBase.New(owner, owner.Params.Input)
            End Sub
        End Class

        Public Class GH_OutputParamManager
            Inherits GH_ParamManager
            Friend Sub New(owner As GH_Component)
                MyBase.New(owner, owner.Params.Output)
            End Sub
        End Class

    End Class

    Public Class GH_ComponentParamServer
        Private ReadOnly m_owner As GH_Component

        Friend Sub New(owner As GH_Component)
            m_owner = owner
        End Sub

        Public ReadOnly Property Input As New List(Of IGH_Param)
        Public ReadOnly Property Output As New List(Of IGH_Param)

        Public ReadOnly Property Count As Integer
            Get
                Return Input.Count + Output.Count
            End Get
        End Property

        Friend Sub Register(list As List(Of IGH_Param), param As IGH_Param, index As Integer)
            DirectCast(param, GH_DocumentObject).OwnerComponent = m_owner
            list.Insert(index, param)
        End Sub

        ''' <summary>Isolate also removes the parameter's wires.</summary>
        Friend Sub Unregister(list As List(Of IGH_Param), param As IGH_Param, isolate As Boolean)
            list.Remove(param)
            If Not isolate Then Return
            For Each source In param.Sources.ToList()
                param.RemoveSource(source)
            Next
            For Each recipient In param.Recipients.ToList()
                recipient.RemoveSource(param)
            Next
        End Sub

        Public Function RegisterInputParam(param As IGH_Param) As Boolean
            Return RegisterInputParam(param, Input.Count)
        End Function

        Public Function RegisterInputParam(param As IGH_Param, index As Integer) As Boolean
            Register(Input, param, index)
            Return True
        End Function

        Public Function RegisterOutputParam(param As IGH_Param) As Boolean
            Return RegisterOutputParam(param, Output.Count)
        End Function

        Public Function RegisterOutputParam(param As IGH_Param, index As Integer) As Boolean
            Register(Output, param, index)
            Return True
        End Function

        Public Function UnregisterInputParameter(param As IGH_Param) As Boolean
            Return UnregisterInputParameter(param, True)
        End Function

        Public Function UnregisterInputParameter(param As IGH_Param, isolate As Boolean) As Boolean
            Unregister(Input, param, isolate)
            Return True
        End Function

        Public Function UnregisterOutputParameter(param As IGH_Param) As Boolean
            Return UnregisterOutputParameter(param, True)
        End Function

        Public Function UnregisterOutputParameter(param As IGH_Param, isolate As Boolean) As Boolean
            Unregister(Output, param, isolate)
            Return True
        End Function

        ''' <summary>The parameter lists changed: the canvas lays the component out again.</summary>
        Public Sub OnParametersChanged()
            m_owner.OnDisplayExpired(True)
        End Sub
    End Class

    ''' <summary>One iteration's view of a component's data.</summary>
    Friend Class GH_DataAccess
        Implements IGH_DataAccess

        Private ReadOnly m_owner As GH_Component
        Private ReadOnly m_iteration As Integer

        Friend Sub New(owner As GH_Component, iteration As Integer)
            m_owner = owner
            m_iteration = iteration
        End Sub

        ''' <summary>This iteration's item; the last one repeats. False when there is none.</summary>
        Public Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
            Dim tree = m_owner.Params.Input(index).VolatileData
            ' Every branch is flattened into one list and iteration i takes item i, the last one
            ' repeating. With branches {0} holding 1 and 2 and {1} holding 5, iterations 2 and 5
            ' both read 5. Grasshopper instead matches data branch by branch.
            Dim items = tree.Paths.SelectMany(Function(p) tree.BranchItems(p).Cast(Of Object)).ToList()
            If items.Count = 0 Then Return False
            Dim item = items(Math.Min(m_iteration, items.Count - 1))
            If item Is Nothing Then Return False
            destination = DirectCast(GH_Convert.ToType(item, GetType(T)), T)
            Return True
        End Function

        ''' <summary>The parameter's own structure (a converted copy for another item type).</summary>
        Public Function GetDataTree(Of T As {Class, IGH_Goo})(index As Integer, ByRef tree As GH_Structure(Of T)) As Boolean Implements IGH_DataAccess.GetDataTree
            Dim data = m_owner.Params.Input(index).VolatileData
            tree = TryCast(data, GH_Structure(Of T))
            If tree IsNot Nothing Then Return True
            tree = New GH_Structure(Of T)
            For Each path In data.Paths
                tree.AppendRange(data.BranchItems(path).Cast(Of Object).Select(Function(x) DirectCast(GH_Convert.ToType(x, GetType(T)), T)), path)
            Next
            Return True
        End Function

        Public Function SetData(index As Integer, data As Object) As Boolean Implements IGH_DataAccess.SetData
            Return SetDataList(index, {data})
        End Function

        Public Function SetDataList(index As Integer, data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
            ' Each iteration writes to its own branch {i}, so three iterations give branches {0},
            ' {1} and {2} of one item each; Grasshopper keeps the input's branch path instead, so
            ' items from a single input branch end up together on {0}.
            m_owner.Params.Output(index).AddVolatileDataList(New GH_Path(m_iteration), data)
            Return True
        End Function

        Public Function SetDataTree(index As Integer, tree As IGH_Structure) As Boolean Implements IGH_DataAccess.SetDataTree
            m_owner.Params.Output(index).AddVolatileDataTree(tree)
            Return True
        End Function
    End Class

End Namespace
