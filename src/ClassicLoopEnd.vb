' Closes a Grasshopper feedback loop opened by a matching Loop Start component: each solution
' reads the data trees coming back from the loop body, hands them to Loop Start's LoopData and
' expires Loop Start so the body runs again. BeforeSolveInstance finds the Loop Start through the
' link wire on input 0. The two components share state through Friend members: Loop Start's
' Counter, loopNumber, LoopData and Clicked, and this component's MyStop stopwatch. The loop ends
' when countEnd reaches loopNumber or Exit is true, and a double-click or an elapsed timeout
' pauses it instead. Menu toggles choose whether output appears every pass or only at the end, and
' whether passes are recorded into a separate tree.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Public Class ClassicLoopEnd
  Inherits GH_Component
  Implements IGH_VariableParameterComponent

  ''' <summary>
  ''' Timeout in milliseconds for one pass, measured from Loop Start's solve to this one; 0 disables
  ''' the check. It is set from the menu text box and saved with the document.
  ''' </summary>
  Dim TimeOutVal As Long = 0
#Region "Info"

  ''' <summary>
  ''' Name of the component
  ''' </summary>
  Public Sub New()
    MyBase.New("Loop End",
               "Loop End",
               "End the loop with this one. Double click to pause the loop.",
               "Anemone", "Classic")
    Me.Message = msg
    Me.NickName = "Loop End"
  End Sub

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.le2

    End Get
  End Property
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.primary
    End Get
  End Property

  ''' <summary>
  ''' Only top-row digits, keypad digits and Backspace get through. KeyData carries
  ''' modifier bits, so Shift or Ctrl with a digit falls outside both ranges and is suppressed.
  ''' </summary>
  Private Sub TimeKeyDown(sender As Object, e As KeyEventArgs)


    Dim suppress As Boolean = True

    If e.KeyData >= Keys.D0 And e.KeyData <= Keys.D9 Then

      suppress = False

    End If
    If e.KeyData = Keys.Back Then

      suppress = False

    End If

    If e.KeyData >= Keys.NumPad0 And e.KeyData <= Keys.NumPad9 Then
      suppress = False
    End If

    e.SuppressKeyPress = suppress

  End Sub

  Private Sub TimeTextChange(sender As GH_MenuTextBox, text As String)

    Dim val As Long = 0

    ' Any text that does not parse, including an empty box, sets the timeout to 0, which turns it
    ' off.
    If Long.TryParse(text, val) Then
      TimeOutVal = val
    Else
      TimeOutVal = 0
    End If

  End Sub

#End Region

#Region "I/O"

  Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

    writer.SetString("state", msg)
    writer.SetBoolean("pausedState", pause)
    writer.SetInt64("TimeOutVal", TimeOutVal)
    Return MyBase.Write(writer)
  End Function
  Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

    msg = reader.GetString("state")
    pause = reader.GetBoolean("pausedState")
    TimeOutVal = reader.GetInt64("TimeOutVal")

    If Not pause Then
      Me.NickName = "Loop End"
    Else
      Me.NickName = "Loop Paused"
    End If

    ' The two mode flags are rebuilt from the saved message text; a text matching none of the four
    ' modes leaves itemchk and recchk at their current values.
    If msg = "Constant output" Then

      itemchk = False
      recchk = False

    ElseIf msg = "Constant & Record" Then

      itemchk = False
      recchk = True

    ElseIf msg = "Output last" Then

      itemchk = True
      recchk = False

    ElseIf msg = "Last & Record" Then

      itemchk = True
      recchk = True

    End If
    Me.Message = msg
    Return MyBase.Read(reader)

  End Function
#End Region

#Region "Attributes"

  Public Overrides Sub CreateAttributes()

    m_attributes = New ClassicLoopEndAttributes(Me)

  End Sub
#End Region

#Region "Menu"

  Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)

    MyBase.AppendAdditionalComponentMenuItems(menu)

    Dim TimeOutMenu = Menu_AppendItem(menu, "Set timeout value", Nothing,
                                      My.Resources.stop20x20morph)


    Menu_AppendItem(TimeOutMenu.DropDown, "Timeout value in milliseconds", Nothing, False, False)
    ' The text box shows the current timeout; TimeKeyDown filters keys and TimeTextChange stores
    ' each edit.
    Menu_AppendTextItem(TimeOutMenu.DropDown, CStr(TimeOutVal),
                        AddressOf TimeKeyDown,
                        AddressOf TimeTextChange, True)
    Menu_AppendSeparator(menu)

    ' Check states come from itemchk and recchk, so the menu matches the mode shown in Message.
    Menu_AppendItem(menu, "Output after the last", AddressOf outputSwitch, True, itemchk)
    Menu_AppendItem(menu, "Record data", AddressOf recordSwitch, True, recchk)

  End Sub
#End Region

#Region "Values"
  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)

    ' Input 0 is the link from Loop Start and input 1 the Exit flag; data streams start at index
    ' 2, which is why the parameter methods below offset by 2.
    pManager.AddParameter(New LinkParameter)
    pManager.AddBooleanParameter("Exit", "E", "Set to true to exit the loop", GH_ParamAccess.item, False)
    pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.tree)
    Params.Input(1).Optional = True

  End Sub
  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)

    ' Outputs hold only data streams, so output k pairs with input k + 2.
    pManager.AddGenericParameter("Data", "D0", "Data after the loop", GH_ParamAccess.tree)

  End Sub

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return GuidsBase.Anemone04.ClassicLoopEnd
    End Get
  End Property
  ''' <summary>
  ''' Data merged from the data inputs on the current pass; copied into Loop Start's LoopData and
  ''' output when recording is off.
  ''' </summary>
  Friend Property AnyData As New GH_Structure(Of IGH_Goo)
  ''' <summary>
  ''' Set by a double-click or by the timeout; while true each solve only re-outputs stored data and
  ''' does not expire Loop Start.
  ''' </summary>
  Friend Property pause As Boolean = False
  ''' <summary>
  ''' Passes completed in the current run; compared against Loop Start's loopNumber and copied to
  ''' its Counter.
  ''' </summary>
  Friend Property countEnd As Integer
  ''' <summary>
  ''' Restarted by Loop Start on each of its solves and stopped at the end of SolveInstance, so
  ''' ElapsedMilliseconds covers one pass of the loop body.
  ''' </summary>
  Friend MyStop As New Stopwatch

#End Region

  ''' <summary>
  ''' One of four mode texts; itemchk and recchk must stay in step with it, as outputSwitch,
  ''' recordSwitch and Read keep them.
  ''' </summary>
  Dim msg As String = "Constant output"
  Dim itemchk As Boolean = False
  Dim recchk As Boolean = False
  Dim recData As New GH_Structure(Of IGH_Goo) 'recorded data
  ''' <summary>
  ''' Set by FindStart before each solve; Nothing makes SolveInstance return at once.
  ''' </summary>
  Dim ls As ClassicLoopStart

  ''' <summary>
  ''' Last Exit value read; it also decides whether the next pass merges new input, and is reset
  ''' only when Loop Start raises Clicked.
  ''' </summary>
  Dim stopLoop As Boolean

  Protected Overrides Sub BeforeSolveInstance()

    If Params.Count > 0 Then

      FindStart()

    End If

  End Sub
  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    If Not ls Is Nothing Then

      ' Clicked is raised by Loop Start on a rerun or a blank input source, and by
      ' DestroyParameter; consuming it here restarts the count. Without it a finished run keeps
      ' countEnd at loopNumber and later solves go straight to the final branch.
      If ls.Clicked Then

        ls.Clicked = False
        countEnd = 0
        stopLoop = False

      End If

    Else
      Exit Sub
    End If

    ' With no timeout the stopwatch is zeroed, so the check below cannot fire.
    If TimeOutVal = 0 Then
      MyStop.Reset()
    End If

    ' Example: with TimeOutVal 5000, a pass that took 6200 ms since Loop Start solved sets pause.
    If MyStop.ElapsedMilliseconds > TimeOutVal And TimeOutVal > 0 Then

      pause = True
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Timeout value reached")

    End If

    If pause Then

      ' Leaving the stopwatch zeroed means unpausing starts a fresh measurement.
      MyStop.Reset()

      If Me.Name <> "Loop Paused" Then

        Me.Name = "Loop Paused"
        Me.NickName = "Loop Paused"

      End If


      'record data here
      If recchk Then

        DispatchInputData(recData, DA, 0)

      Else

        DispatchInputData(AnyData, DA, 0)

      End If
      ' Returning here skips ls.ExpireSolution, which is what halts the loop; countEnd is kept, so
      ' unpausing continues from the same pass.
      Exit Sub

    End If

    ' A new run, at countEnd 0, discards the previous recording.
    If countEnd = 0 And recchk = True Then

      recData.Clear()

    End If

    AnyData.Clear()

    ' stopLoop still holds the previous pass's Exit value here, because Exit is read only after
    ' merging.
    If Not stopLoop Then

      MergeInputData(AnyData, DA, 2, Me)

    End If

    DA.GetData(Of Boolean)(1, stopLoop)

    If recchk = True Then

      RecordData(AnyData, recData, countEnd)

    End If

    ' With loopNumber 3 this branch handles the solves arriving with countEnd 0, 1 and 2, each
    ' raising it and expiring Loop Start; the solve that arrives with countEnd 3 takes the final
    ' branch. With loopNumber 0 the first solve goes straight there.
    If countEnd < ls.loopNumber Then

      If countEnd > 0 And stopLoop = False Then

        If Me.Name <> "Running..." Then

          Me.Name = "Running..."
          Me.NickName = "Running..."

        End If

      ElseIf countEnd > 0 And stopLoop = True Then

        If Me.Name <> "Loop End" Then

          Me.Name = "Loop End"
          Me.NickName = "Loop End"

        End If

      End If

      ' An Exit pass does not count, so Loop Start's Counter stays at the last completed pass.
      If stopLoop = False Then

        countEnd += 1

      End If

      ' Loop Start dispatches LoopData instead of its own inputs whenever Counter is above 0, so
      ' this feeds the next pass.
      CopyTreeToStartParameter()

      ' Constant modes output every pass; Last modes output only when Exit ends the loop here or
      ' when the count runs out below.
      If Not itemchk Then

        If recchk Then
          If Not recData Is Nothing Then
            DispatchInputData(recData, DA, 0)

          End If

        Else
          If Not AnyData Is Nothing Then
            DispatchInputData(AnyData, DA, 0)
          End If
        End If

      ElseIf itemchk And stopLoop Then

        If recchk Then
          If Not recData Is Nothing Then
            DispatchInputData(recData, DA, 0)

          End If

        Else
          If Not AnyData Is Nothing Then
            DispatchInputData(AnyData, DA, 0)
          End If
        End If

      End If

      ls.Counter = countEnd

      If Not stopLoop Then

        SetupInterruptIcon()
        ' ExpireSolution(True) makes Loop Start solve again, which recomputes the loop body
        ' downstream and brings this component back into SolveInstance.
        ls.ExpireSolution(True)

      End If

    ElseIf countEnd >= ls.loopNumber Then

      If recchk Then
        If Not recData Is Nothing Then
          DispatchInputData(recData, DA, 0)

        End If

      Else
        If Not AnyData Is Nothing Then
          DispatchInputData(AnyData, DA, 0)
        End If
      End If

      If Not Me.Name = "Loop End" Then

        Me.Name = "Loop End"
        Me.NickName = "Loop End"

      End If

    End If
    ' Stopping here keeps idle time between runs out of the measurement; Loop Start restarts it.
    MyStop.Stop()
  End Sub

  Private Sub CopyTreeToStartParameter()

    ' LoopData is cleared and refilled in place, so Loop Start keeps the same structure instance.
    Dim loopData = ls.LoopData

    loopData.Clear()

    If Not AnyData Is Nothing Then

      loopData.MergeStructure(AnyData)
    End If

  End Sub

  ''' <summary>
  ''' Flips the output-after-last flag and moves msg to the matching mode text, e.g. "Constant &amp;
  ''' Record" becomes "Last &amp; Record".
  ''' </summary>
  Private Sub outputSwitch(sender As Object, e As EventArgs)

    Select Case msg
      Case "Constant output"
        msg = "Output last"
      Case "Constant & Record"
        msg = "Last & Record"
      Case "Output last"
        msg = "Constant output"
      Case "Last & Record"
        msg = "Constant & Record"
    End Select
    itemchk = Not itemchk

    Me.Message = msg
    ' OnDisplayExpired only redraws the Message; the solution is not recomputed.
    Me.OnDisplayExpired(True)

  End Sub
  ''' <summary>
  ''' Toggles recording, mapping msg the same way, e.g. "Output last" becomes "Last &amp; Record".
  ''' </summary>
  Private Sub recordSwitch(sender As Object, e As EventArgs)

    Select Case msg
      Case "Constant output"
        msg = "Constant & Record"
      Case "Constant & Record"
        msg = "Constant output"
      Case "Output last"
        msg = "Last & Record"
      Case "Last & Record"
        msg = "Output last"
    End Select
    recchk = Not recchk

    Me.Message = msg

    'reset record
    recData.Clear()

    Me.OnDisplayExpired(True)

  End Sub

  Private Function FindStart() As Boolean

    Dim KeepGoing As Boolean = True

    ' ls is cleared first, so a failed lookup leaves it Nothing and SolveInstance exits.
    ls = Nothing

    If Params.Input(0).SourceCount = 1 Then

      ' Loop Start is recognised by the ComponentGuid of the component owning the wired source; a
      ' source without a parent leaves ls Nothing without a message.
      If Params.Input(0).Sources(0).Attributes.Parent IsNot Nothing AndAlso Params.Input(0).Sources(0).Attributes.Parent.DocObject.ComponentGuid = GuidsBase.Anemone04.ClassicLoopStart Then

        ls = TryCast(Params.Input(0).Sources(0).Attributes.Parent.DocObject, ClassicLoopStart)

        If ls Is Nothing Then

          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Could not recognize Loop Start.")
          KeepGoing = False

        End If

      End If

    ElseIf Params.Input(0).SourceCount = 0 Then

      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with Loop Start.")
      KeepGoing = False

    Else

      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with only ONE (eins, uno, un, so, jeden) Loop Start.")
      KeepGoing = False
    End If

    ' Loop Start has link, counter and data outputs and this has link, Exit and data inputs, so
    ' equal counts mean equal data streams.
    If Not ls Is Nothing AndAlso ls.Params.Output.Count <> Params.Input.Count Then

      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
      KeepGoing = False

    End If

    Return KeepGoing

  End Function

  ' Implement the CanInsertParameter method of IGH_VariableParameterComponent interface
  Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
    'make sure the side is input
    If side = GH_ParameterSide.Output Then Return False
    'make sure param is not inserted before the "list or curves" param
    If index > 1 Then Return True
    'otherwise the insert is not allowed
    Return False
  End Function

  ' Implement the CanRemoveParameter method of IGH_VariableParameterComponent interface
  Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
    'make sure the side is input
    If side = GH_ParameterSide.Output Then Return False
    'make sure param is not removed at the "curves" param
    If index > 1 And Params.Input.Count > 3 Then
      ' More than 3 inputs keeps at least one data stream after removal.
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
    ' Each inserted data input gets its output at index - 2, e.g. inserting at input 3 registers
    ' output 1.
    Params.RegisterOutputParam(Output, index - 2)

    Dim Input As New Grasshopper.Kernel.Parameters.Param_GenericObject
    'set props
    Input.Name = "Data"
    Input.NickName = "D0"
    Input.Access = GH_ParamAccess.tree

    Return Input
  End Function

  ' Implement the DestroyParameter method of IGH_VariableParameterComponent interface
  Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
    'variable parameters don't have any extra record to delete except for the parameter itself
    Params.UnregisterOutputParameter(Params.Output(index - 2))

    ' Clicked makes the next solve restart the count, since the stream layout changed mid-run.
    If Not ls Is Nothing Then

      ls.Clicked = True

    End If

    Return True
  End Function

  ' Implement the VariableParameterMaitenance method of IGH_VariableParameterComponent interface
  Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
    'tweak all the params 
    Naming.FixInputNicknames(Params, 2)
    Naming.FixOutputNicknames(Params, 0)
    ' Output count plus the link and Exit inputs must equal the input count.
    If (Params.Output.Count + 2) <> Params.Input.Count Then
      RepairParameterMatching()
    End If
  End Sub

  Private Sub RepairParameterMatching()
    ' while there are not the same amount of output params as there are input params,
    ' then add what is missing or remove superfluous output parameters
    While Params.Output.Count + 2 <> Params.Input.Count
      If Params.Output.Count + 2 < Params.Input.Count Then
        'add output param
        Params.RegisterOutputParam(New Param_GenericObject())
      Else
        'remove output param
        Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
      End If
    End While

    ' This second call only renames, since the counts now match and RepairParameterMatching is not
    ' entered again.
    VariableParameterMaintenance()

  End Sub

End Class

Public Class ClassicLoopEndAttributes
  Inherits GH_ComponentAttributes

  Public Sub New(ByVal owner As ClassicLoopEnd)
    MyBase.New(owner)
  End Sub

  Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

    Dim loopEnd As ClassicLoopEnd

    ' Only double-clicks inside ContentBox toggle pause; others are ignored here.
    If ContentBox.Contains(e.CanvasLocation) Then

      loopEnd = DirectCast(Owner, ClassicLoopEnd)
      loopEnd.pause = Not loopEnd.pause
      ' Expiring re-solves this component: when pausing it re-outputs stored data, and when
      ' unpausing it continues the loop from countEnd.
      loopEnd.ExpireSolution(True)
      Return GH_ObjectResponse.Handled

    End If

    Return GH_ObjectResponse.Ignore

  End Function

  Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)

    Select Case channel
      Case GH_CanvasChannel.Wires
        ' The wire channel draws the link wire with CustomRendering instead of the default wires.
        CustomRendering.RenderLinkWire(canvas, graphics, channel, DirectCast(Owner, GH_Component))
      Case GH_CanvasChannel.Objects
        MyBase.Render(canvas, graphics, channel)
      Case Else
        MyBase.Render(canvas, graphics, channel)
    End Select

  End Sub

End Class
