Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' Opens the loop. The inputs are Repeat, Trigger and the data streams. The outputs are the link to
''' Loop End, Counter and the matching streams, so input and output counts stay equal and share
''' indices.
''' </summary>
Public Class ClassicLoopStart
  Inherits GH_Component
  Implements IGH_VariableParameterComponent

#Region "Info"

  ''' <summary>
  ''' Name of the component
  ''' </summary>
  Public Sub New()
    MyBase.New("Loop Start",
               "Loop Start",
               "Start the loop with this one. Double click to rerun.",
               "Anemone", "Classic")
    ' Watches expiry to tell an upstream change, which restarts the loop, apart from Loop End's
    ' own re-expiry, which continues it.
    AddHandler Me.SolutionExpired, AddressOf reactionExp

  End Sub
  Public Overrides Sub CreateAttributes()

    m_attributes = New ClassicLoopStartAttributes(Me)

  End Sub
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.primary
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
    Get
      Return My.Resources.ls2

    End Get
  End Property

#End Region

#Region "Values"
  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)

    ' The default of 0 runs the chain once without feeding back.
    pManager.AddIntegerParameter("Repeat", "N", "Number of repeats", GH_ParamAccess.item, 0)
    ' Its data is never read. Wiring a source here only lets an upstream change restart the loop.
    pManager.AddGenericParameter("Trigger", "T", "If you want trigger loop to restart", GH_ParamAccess.tree)
    pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.tree)
    pManager.Param(0).Optional = True
    pManager.Param(1).Optional = True
    pManager.Param(2).Optional = True

  End Sub
  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)

    pManager.AddParameter(New LinkParameter, ">", ">", "Connect to Loop End", GH_ParamAccess.item)
    pManager.AddIntegerParameter("Counter", "C", "Counter", GH_ParamAccess.item)
    pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.tree)

  End Sub

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return GuidsBase.Anemone04.ClassicLoopStart
    End Get
  End Property

  ''' <summary>
  ''' Written by Loop End after each pass. A value of 0 means the next solve takes fresh input
  ''' instead of fed-back data.
  ''' </summary>
  Friend Property Counter As Integer = 0
  Friend Property StartData As New GH_Structure(Of IGH_Goo)
  Friend Property loopNumber As Integer

  Friend Property Clicked As Boolean

#End Region

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    If FindEnd() = False Then
      Exit Sub
    End If

    DA.GetData(Of Integer)(0, loopNumber)

    StartData.Clear()

    ' The first pass reads the user's data, and later passes replay what Loop End copied into
    ' LoopData.
    If Counter = 0 Then

      MergeInputData(StartData, DA, 2, Me)

      If Not StartData Is Nothing Then
        DispatchInputData(StartData, DA, 2)
      End If


    Else

      DispatchInputData(LoopData, DA, 2)

    End If

    If Not MyLoopEnd Is Nothing Then

      ' Starts the per-pass timeout clock that Loop End checks and stops.
      MyLoopEnd.MyStop.Restart()

    End If

    DA.SetData(1, Counter)

  End Sub

  ''' <summary>
  ''' Filled in place by Loop End with the previous pass's result.
  ''' </summary>
  Friend Property LoopData As New GH_Structure(Of IGH_Goo)

  Dim MyLoopEnd As ClassicLoopEnd = Nothing

  ''' <summary>
  ''' Requires exactly one recipient on the link output, and that recipient's parent must carry the
  ''' Loop End GUID.
  ''' </summary>
  Private Function FindEnd() As Boolean

    Dim KeepGoing As Boolean = True

    If Params.Output(0).Recipients.Count = 0 Then

      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with Loop Start.")
      KeepGoing = False

    ElseIf Params.Output(0).Recipients.Count > 1 Then

      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.")
      KeepGoing = False

    Else

      If Not Params.Output(0).Recipients(0).Attributes.Parent Is Nothing Then

        If Params.Output(0).Recipients(0).Attributes.Parent.DocObject.ComponentGuid <> GuidsBase.Anemone04.ClassicLoopEnd Then

          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not recognize Loop End.")
          KeepGoing = False

        Else

          MyLoopEnd = TryCast(Params.Output(0).Recipients(0).Attributes.Parent.DocObject, ClassicLoopEnd)

        End If

      End If

      ' Loop End's inputs and these outputs both start with two fixed parameters, so equal totals
      ' mean equal data streams.
      If Not MyLoopEnd Is Nothing AndAlso MyLoopEnd.Params.Input.Count <> Params.Output.Count Then

        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
        KeepGoing = False

      End If

    End If

    Return KeepGoing

  End Function
  ''' <summary>
  ''' Input 0 is skipped, so changing Repeat alone does not reset anything. A source in the Blank
  ''' phase means something upstream of Trigger or a data stream was expired. Expiry coming from
  ''' Loop End leaves those sources solved, so only upstream changes reset the counter and signal
  ''' Loop End through Clicked.
  ''' </summary>
  Private Sub reactionExp(sender As Object, e As GH_SolutionExpiredEventArgs)

    If Params.Input.Count > 0 Then
      For i = 1 To Params.Input.Count - 1

        For j = 0 To Params.Input(i).SourceCount - 1

          If Params.Input(i).Sources(j).Phase = GH_SolutionPhase.Blank Then
            Counter = 0 'reset counter
            Params.Input(0).ClearData()
            Clicked = True

          End If

        Next

      Next

    End If


  End Sub

  ' Implement the CanInsertParameter method of IGH_VariableParameterComponent interface
  Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
    'make sure the side is input
    If side = GH_ParameterSide.Output Then Return False
    'make sure param is not inserted before the "list or curves" param
    If index < 2 Then Return False
    'otherwise the insert is allowed
    Return True
  End Function

  ' Implement the CanRemoveParameter method of IGH_VariableParameterComponent interface
  Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
    'make sure the side is input
    If side = GH_ParameterSide.Output Then Return False
    'make sure param is not removed at the "curves" param
    If index > 1 And Params.Input.Count > 3 Then
      Return True
    End If
    'otherwise the removal is not allowed
    Return False
  End Function

  ' Implement the CreateParameter method of IGH_VariableParameterComponent interface
  Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
    'variable (output) parameters

    Dim Output As New Grasshopper.Kernel.Parameters.Param_GenericObject
    'set props
    Output.Name = "Data"
    Output.NickName = "D0"
    Output.Access = GH_ParamAccess.tree
    ' Inputs and outputs share the same two fixed leading slots, so the new output goes at the
    ' same index.
    Params.RegisterOutputParam(Output, index)

    Dim Input As New Grasshopper.Kernel.Parameters.Param_GenericObject
    'set props
    Input.Name = "Data"
    Input.NickName = "D0"
    Input.Access = GH_ParamAccess.tree
    ' Optional so that an unwired stream does not stop the component from solving.
    Input.Optional = True
    Return Input


  End Function

  ' Implement the DestroyParameter method of IGH_VariableParameterComponent interface
  Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
    'variable parameters don't have any extra record to delete except for the parameter itself

    Counter = 0 'reset counter
    ' Removing a stream restarts the loop on both sides.
    Clicked = True

    Params.UnregisterOutputParameter(Params.Output(index))
    Return True
  End Function

  ' Implement the VariableParameterMaitenance method of IGH_VariableParameterComponent interface
  Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
    'tweak all the params 
    Naming.FixInputNicknames(Params, 2)
    Naming.FixOutputNicknames(Params, 2)
    ' Invariant: one output per input, index for index.
    If Params.Output.Count <> Params.Input.Count Then
      RepairParameterMatching()
    End If
  End Sub

  Private Sub RepairParameterMatching()
    If Params.Output.Count = Params.Input.Count Then
      Exit Sub
    End If
    ' while there are not the same amount of output params as there are input params,
    ' then add what is missing or remove superfluous output parameters
    While Params.Output.Count <> Params.Input.Count
      If Params.Output.Count < Params.Input.Count Then
        'add output param
        Params.RegisterOutputParam(New Param_GenericObject())
      Else
        'remove output param
        Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
      End If
    End While

    VariableParameterMaintenance()

  End Sub

End Class

Public Class ClassicLoopStartAttributes
  Inherits GH_ComponentAttributes

  Public Sub New(ByVal owner As ClassicLoopStart)
    MyBase.New(owner)
  End Sub

  ''' <summary>
  ''' A double-click inside the body reruns the loop: the counter goes back to 0 and Clicked makes
  ''' Loop End start its count again.
  ''' </summary>
  Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

    If ContentBox.Contains(e.CanvasLocation) Then

      Dim loopStart = DirectCast(Owner, ClassicLoopStart)
      loopStart.Counter = 0
      loopStart.Clicked = True
      loopStart.ExpireSolution(True)
      Return GH_ObjectResponse.Handled

    End If

    Return GH_ObjectResponse.Ignore

  End Function

End Class
