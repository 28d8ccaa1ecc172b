' Starts a loop: it gathers the iteration count and data on a normal solve and passes them on
' through its outputs. The paired Loop End sets CalledByLoopEnd, Counter, NumOfLoop and LoopData
' on a document copy and then expires it. In that mode it skips its inputs and sends out the data
' the end assigned. Its outputs are the link, the counter and one output per data input, so they
' always number one more than its inputs.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Public Class LoopStart
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Private Fields"
    ''' <summary>
    ''' Set by the Loop End on each pass to make the solve use LoopData rather than the inputs.
    ''' </summary>
    Friend CalledByLoopEnd As Boolean
    Private MyLoopEnd As LoopEnd = Nothing
    Friend InceptValue As Double
    Friend NumOfLoop As Integer
    ''' <summary>
    ''' Data for the current pass; the Loop End replaces it after every iteration.
    ''' </summary>
    Friend LoopData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Pass number shown on the counter output, set by the Loop End before each pass.
    ''' </summary>
    Friend Counter As Integer = 0
#End Region


#Region "Constructors"
    Public Sub New()
        MyBase.New("Fast Loop Start", "FastLoopStart", "Loop Start", "Anemone", "Fast")
    End Sub
#End Region

#Region "IUI Members"
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.SpeedyLoopStart
        End Get
    End Property

    Public Overrides Sub CreateAttributes()
        m_attributes = New LoopStartAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.Loop_Start_Fast
        End Get
    End Property
#End Region

#Region "Properties"


#End Region

#Region "Register I/O"
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' Input 0 is the iteration count, default 0, and data streams begin at index 1. Outputs
        ' put the link at 0, the counter at 1 and streams from 2.
        pManager.AddIntegerParameter("Iterations", "I", "Loop iterations", GH_ParamAccess.item, 0)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)

        Params.Input(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddParameter(New LinkParameter, ">", ">", "Connect to Loop End", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Counter", "C", "Counter", GH_ParamAccess.item)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)
    End Sub

    Public Overrides Sub AddedToDocument(document As GH_Document)
        MyBase.AddedToDocument(document)
    End Sub
#End Region

#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        If FindEnd() = False Then
            Return
        End If

        If CalledByLoopEnd = False Then
            ' A missing iteration value stops the solve before any data is gathered.
            If DA.GetData(0, NumOfLoop) = False Then Return

            LoopData.Clear()
            ' Reloads LoopData from the data inputs starting at index 1.
            DataManagement.MergeInputData(LoopData, DA, 1, Me)

            CalledByLoopEnd = False
        End If

        ' In both modes, LoopData goes to the outputs from index 2, next to the counter.
        DataManagement.DispatchInputData(LoopData, DA, 2)
        DA.SetData(1, Counter)
    End Sub

    Private Function FindEnd() As Boolean
        Dim KeepGoing As Boolean = True
        ' Exactly one Loop End may be connected to the link output, recognised by component id.
        If Params.Output(0).Recipients.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with Loop Start.")
            KeepGoing = False
        ElseIf Params.Output(0).Recipients.Count > 1 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.")
            KeepGoing = False
        Else
            If Params.Output(0).Recipients(0).Attributes.Parent IsNot Nothing Then
                If Params.Output(0).Recipients(0).Attributes.Parent.DocObject.ComponentGuid <> GuidsBase.Anemone04.SpeedyLoopEnd Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not recognize Loop End.")
                    KeepGoing = False
                Else
                    MyLoopEnd = TryCast(Params.Output(0).Recipients(0).Attributes.Parent.DocObject, LoopEnd)
                End If
            End If

            ' End inputs must equal start outputs; each side counts two fixed parameters plus its
            ' streams.
            If MyLoopEnd IsNot Nothing AndAlso MyLoopEnd.Params.Input.Count <> Params.Output.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
                KeepGoing = False
            End If
        End If

        Return KeepGoing
    End Function
#End Region

#Region "Params"
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        ' LoopStart can insert extra input parameters at indices 1+
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            ' Inputs can be inserted from index 1 on, so the iteration input stays first.
            If index < 1 Then Return False
            Return True
        End If
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        ' LoopStart can NOT remove minimum input parameters below this index
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            ' Removing needs index 1 or later and more than 2 inputs, so one data stream always
            ' remains.
            If index > 0 And Params.Input.Count > 2 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        Dim p As New Param_GenericObject With {
            .Name = "Data",
            .NickName = "D0",
            .Access = GH_ParamAccess.list
            }
        ' Adds the paired output one slot later: input index 2 becomes output index 3, because the
        ' link and counter outputs precede the streams.
        Params.RegisterOutputParam(p, index + 1)

        ' Added data inputs are optional, like the first.
        Return New Param_GenericObject With {
            .Name = "Data",
            .NickName = "D0",
            .Access = GH_ParamAccess.list,
            .Optional = True
        }
    End Function

    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        ' Drops the output paired with the removed input, using the same offset of 1.
        Params.UnregisterOutputParameter(Params.Output(index + 1))
        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
        Naming.FixInputNicknames(Params, 1)
        Naming.FixOutputNicknames(Params, 2)

        ' The rule is outputs = inputs + 1; with 3 inputs and 5 outputs, the last output is
        ' removed.
        If Params.Output.Count <> Params.Input.Count + 1 Then
            RepairParameterMatching()
        End If
    End Sub

    Private Sub RepairParameterMatching()
        ' Trims or adds trailing outputs until the rule holds. Nicknames are then fixed again,
        ' with no further repair once the counts match.
        Do
            If Params.Output.Count = Params.Input.Count + 1 Then
                Exit Do
            ElseIf Params.Output.Count < Params.Input.Count + 1 Then
                Params.RegisterOutputParam(New Param_GenericObject)
            Else
                Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
            End If
        Loop
        VariableParameterMaintenance()
    End Sub

#End Region

End Class
