Imports Grasshopper
Imports Grasshopper.Kernel
Imports System.Drawing
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

''' <summary>
''' Drives a second Grasshopper definition as a loop. The definition is loaded from a .gh file or
''' restored from stored bytes. On each pass this component hands data to that definition's
''' loop-input component, expires the definition, and reads the result back from its loop-output
''' component.
''' </summary>
Public Class RunLoop
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Properties"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return GuidsBase.Anemone04.OutOfCoreLoop
        End Get
    End Property
    ''' <summary>
    ''' Uses custom attributes so that double-clicking the body resets TimerCounter, which makes the
    ''' next timer-mode solve start a fresh run.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
        m_attributes = New RunLoopAttributes(Me)
    End Sub
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.Run_Loop
        End Get
    End Property
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' The DocStored byte tells Read whether an Internal byte array follows. A component with no
    ''' assigned definition writes 0 and no array.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetBoolean("UseTimer", UseTimer)
        writer.SetBoolean("RecordData", RecordData)
        writer.SetString("InputMap", InputMap.ToString)
        writer.SetString("OutputMap", OutputMap.ToString)
        writer.SetInt64("TimeOutVal", TimeOutVal)
        If docBytes IsNot Nothing Then
            writer.SetByte("DocStored", CByte(1))
            writer.SetByteArray("Internal", docBytes)
        Else
            writer.SetByte("DocStored", CByte(0))
        End If
        Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' State is rebuilt in this order: the mappings, then the embedded definition from its binary
    ''' archive, then the first loop-input and loop-output components, found by component GUID.
    ''' Those two references are not stored, so they must be found again here. If no definition is
    ''' available, an error is raised, but the timeout and flags are still read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
        InputMap = MappingList.FromString(reader.GetString("InputMap"))
        OutputMap = MappingList.FromString(reader.GetString("OutputMap"))
        If reader.GetByte("DocStored") = CByte(1) Then
            docBytes = reader.GetByteArray("Internal")
        End If
        If docBytes IsNot Nothing AndAlso docBytes.Length > 0 Then
            'resurruct document
            Dim archive = New GH_IO.Serialization.GH_Archive()
            archive.Deserialize_Binary(docBytes)
            Dim temp_doc = New GH_Document()
            If archive.ExtractObject(temp_doc, "Definition") Then
                doc = temp_doc
            End If
        End If
        If doc IsNot Nothing Then
            ' Cleared before the search so that references from an earlier definition cannot
            ' survive into this one.
            ls = Nothing
            le = Nothing
            For Each obj In (doc.Objects)
                Dim gh_com = TryCast(obj, GH_Component)
                If gh_com IsNot Nothing Then
                    If gh_com.ComponentGuid = GuidsBase.Anemone04.OutOfCoreInput And ls Is Nothing Then
                        ls = CType(gh_com, LoopInput)
                    End If

                    If gh_com.ComponentGuid = GuidsBase.Anemone04.OutOfCoreOutput And le Is Nothing Then
                        le = CType(gh_com, LoopOutput)
                    End If

                    ' Only the first component of each kind is kept, and the search stops once
                    ' both are found.
                    If Not ls Is Nothing And Not le Is Nothing Then Exit For
                End If
            Next
        Else
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to deserialize the internal document.")
        End If
        TimeOutVal = reader.GetInt64("TimeOutVal")
        UseTimer = reader.GetBoolean("UseTimer")
        RecordData = reader.GetBoolean("RecordData")
        UpdateMessage()
        Return MyBase.Read(reader)
    End Function
#End Region


    Sub New()
        MyBase.New("Run Loop", "RunLoop", "Runs the loop from a file. Right click to assign the .gh file.", "Anemone", "Internalized")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        ' The default of 0 still runs one pass, because SolveInstance counts from 0 up to
        ' Iterations inclusive.
        pManager.AddIntegerParameter("Iterations", "I", "Number of loops", GH_ParamAccess.item, 0)
    End Sub
    ''' <summary>
    ''' Starts with no outputs. OpenFromFilepath creates them from the loop-output component's
    ''' inputs.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)

    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)
        ' The timeout sub-menu has a caption and a text box seeded with the current value.
        ' TimeKeyDown filters keystrokes in that box, and TimeTextChange parses its text.
        Dim item = Menu_AppendItem(menu, "Set timeout value", Nothing, My.Resources.stop20x20morph)
        Menu_AppendItem(item.DropDown, "Timeout value in milliseconds", Nothing, False, False)
        Menu_AppendTextItem(item.DropDown, CStr(TimeOutVal), AddressOf TimeKeyDown, AddressOf TimeTextChange, True)
        Menu_AppendSeparator(menu)
        Menu_AppendItem(menu, "Record data", Sub(sm, ee) RecordSwitch(), True, RecordData)
        Menu_AppendItem(menu, "Use timer", Sub(sm, ee) TimerSwitch(), True, UseTimer)
        Menu_AppendSeparator(menu)
        Menu_AppendItem(menu, "Assign .gh file", Sub(sm, ee) OpenFile())
        Menu_AppendItem(menu, "Edit", Sub(sm, ee) OpenInGH(), Not doc Is Nothing)
    End Sub
    ''' <summary>
    ''' Only main-row digits, numpad digits and Backspace get through. KeyData includes modifier
    ''' bits, so a digit typed with Shift or Ctrl falls outside both ranges and is suppressed.
    ''' </summary>
    Private Sub TimeKeyDown(sender As Object, e As KeyEventArgs)
        Dim suppress As Boolean = True
        If e.KeyData >= Keys.D0 And e.KeyData <= Keys.D9 Then
            suppress = False
        ElseIf e.KeyData = Keys.Back Then
            suppress = False
        ElseIf e.KeyData >= Keys.NumPad0 And e.KeyData <= Keys.NumPad9 Then
            suppress = False
        End If
        e.SuppressKeyPress = suppress
    End Sub
    ''' <summary>
    ''' Text that does not parse as a Long, such as an empty box, sets the timeout to 0.
    ''' SolveInstance treats 0 as no timeout in both modes.
    ''' </summary>
    Private Sub TimeTextChange(sender As GUI.GH_MenuTextBox, text As String)
        Dim value As Long = 0
        If Long.TryParse(text, value) Then
            TimeOutVal = value
        Else
            TimeOutVal = 0
        End If
    End Sub
    ''' <summary>
    ''' Each password component in the definition asks for its stored text, and any wrong entry
    ''' aborts. Editing then happens on a duplicate added to the document server and shown on the
    ''' active canvas, not on the embedded instance.
    ''' </summary>
    Private Sub OpenInGH()
        If doc Is Nothing = False Then
            For Each obj As IGH_DocumentObject In doc.Objects
                Dim comp = TryCast(obj, GH_Component)
                If comp IsNot Nothing Then
                    If comp.ComponentGuid = GuidsBase.Anemone04.OutOfCorePassword Then
                        Dim pass = TryCast(comp, SetPassword)
                        If pass IsNot Nothing Then
                            Dim input As String = InputBox("Enter password", "Password protected definition")
                            If input <> pass.pass Then
                                MsgBox("Incorrect password", Title:="Incorrect")
                                Return
                            End If
                        End If
                    End If
                End If
            Next
            Dim cpy = GH_Document.DuplicateDocument(doc)
            Instances.DocumentServer.AddDocument(cpy)
            Dim gh_can = Instances.ActiveCanvas
            If gh_can IsNot Nothing Then
                gh_can.Document = cpy
                ' Marked unmodified so the copy just shown does not count as having unsaved
                ' changes.
                gh_can.Document.IsModified = False
                gh_can.Refresh()
                ' Lets pending UI messages, such as the canvas refresh, run before the copy is
                ' solved.
                Application.DoEvents()
                cpy.NewSolution(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Toggling recording resets the loop and expires the solution right away, so the outputs
    ''' switch between the last pass and the recorded history. TimerSwitch resets the loop without
    ''' forcing a solve.
    ''' </summary>
    Private Sub RecordSwitch()
        RecordData = Not RecordData
        UpdateMessage()
        RestartLoop()
        ExpireSolution(True)
    End Sub
    Private Sub TimerSwitch()
        UseTimer = Not UseTimer
        UpdateMessage()
        RestartLoop()
    End Sub
    ''' <summary>
    ''' The four branches cover every combination of the two flags. For example, Record on and Timer
    ''' off shows "Record".
    ''' </summary>
    Private Sub UpdateMessage()
        If RecordData = True And UseTimer = False Then
            Message = "Record"
        ElseIf RecordData = False And UseTimer = True Then
            Message = "Timer"
        ElseIf RecordData = True And UseTimer = True Then
            Message = "Record & Timer"
        ElseIf RecordData = False And UseTimer = False Then
            Message = ""
        End If
        OnDisplayExpired(True)
    End Sub

#Region "Convergence Data"
    ''' <summary>
    ''' The data carried between passes. It is seeded from this component's inputs through InputMap,
    ''' passed to the loop input as a duplicate on each pass, and replaced afterwards by a duplicate
    ''' of the loop output's data.
    ''' </summary>
    Friend Property LoopData As GH_Structure(Of IGH_Goo) = New GH_Structure(Of IGH_Goo)

    ''' <summary>
    ''' Receives each pass's result through DataManagement.RecordData when recording is on. In that
    ''' case it is dispatched instead of LoopData.
    ''' </summary>
    Private RecordedData As New GH_Structure(Of IGH_Goo)
    Private RecordData As Boolean = False
    Private UseTimer As Boolean = False

    ''' <summary>
    ''' The next pass number in timer mode. Zero means the next solve starts a new run and clears
    ''' the carried and recorded data. It is Friend so the attributes can reset it.
    ''' </summary>
    Friend TimerCounter As Integer = 0
    Private StartMapping As List(Of MappingPair)
    Private EndMapping As List(Of MappingPair)
#End Region

#Region "Communication with file"
    Dim open As New OpenFileDialog
    Dim filepath As String = String.Empty
    Dim ls As LoopInput = Nothing
    Dim le As LoopOutput = Nothing
    ''' <summary>
    ''' Pairs this component's input index with a loop-input output index. An index of -1 marks a
    ''' hidden stream that has no visible input.
    ''' </summary>
    Private InputMap As New MappingList
    ''' <summary>
    ''' Pairs a loop-output input index with this component's output index. An index of -1 marks a
    ''' hidden stream.
    ''' </summary>
    Private OutputMap As New MappingList
    Private doc As GH_Document = Nothing
    ''' <summary>
    ''' The definition as a binary archive with its file path cleared. OpenFromFilepath sets it,
    ''' Write saves it, and Read rebuilds the definition from it.
    ''' </summary>
    Private docBytes As Byte()
    ''' <summary>
    ''' Timeout in milliseconds. 0 turns the timeout check off.
    ''' </summary>
    Dim TimeOutVal As Long = 0
    ''' <summary>
    ''' Restarted at the start of every SolveInstance call. In timer mode the timeout therefore
    ''' limits each single pass, not the whole run.
    ''' </summary>
    Private SafeStop As New Stopwatch
#End Region

#Region "Solution"
    ''' <summary>
    ''' Without the timer, all passes run inside one solve. With the timer, each solve advances at
    ''' most one pass, so the run moves forward only as the component is solved again. In either
    ''' mode the result is routed to the outputs through OutputMap.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        If ls Is Nothing Or le Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Can't find Loop Inputs or Loop Ouputs." & vbCrLf &
                              "If you've used Undo recently, try reloading the loop file." & vbCrLf & "Note: This will disconnect all the input and output wires.")
            Return
        Else
            ' Loop-input outputs and loop-output inputs are paired by index, so their counts must
            ' match.
            If Not ls.Params.Output.Count = le.Params.Input.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
                Return
            End If
        End If

        SafeStop.Restart()

        If UseTimer = False Then
            Dim iterations As Integer
            If DA.GetData(0, iterations) = False Then Return
            LoopData.Clear()
            RecordedData.Clear()
            MergeWithMap(LoopData, Me, InputMap)
            ' The bounds are inclusive. Iterations = 3 gives passes 0, 1, 2 and 3, four runs of
            ' the definition, unless ExitLoop or the timeout stops the loop earlier.
            For i As Integer = 0 To iterations
                ls.LoopData.Clear()
                le.LoopData.Clear()
                ls.Counter = i
                ls.LoopData = LoopData.Duplicate

                ' After the embedded definition is expired, the loop output is told to collect and
                ' compute its data. That data then becomes the carried value for the next pass.
                doc.ExpireSolution()

                le.CollectData()
                le.ComputeData()
                LoopData = le.LoopData.Duplicate
                If RecordData = True Then
                    DataManagement.RecordData(LoopData, RecordedData, i)
                End If

                ' The timeout is checked only after a pass finishes, so a long pass can run past
                ' it before the loop stops.
                If (SafeStop.ElapsedMilliseconds > TimeOutVal) And (TimeOutVal > 0) Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Timeout value reached")
                    Exit For
                End If

                ' The loop output can end the run early. Data from this last pass has already been
                ' kept and recorded.
                If le.ExitLoop = True Then
                    Exit For
                End If
            Next
        Else
            ' A run that ended through ExitLoop stays finished until TimerCounter is set back to 0
            ' by RestartLoop or a double-click. Until then each solve only re-dispatches the last
            ' data.
            If le.ExitLoop = False Or TimerCounter = 0 Then
                Dim iterations As Integer
                If DA.GetData(0, iterations) = False Then Return
                ' Uses the same inclusive count as the other mode: Iterations = 3 allows counters
                ' 0 through 3.
                If TimerCounter <= iterations Then
                    If TimerCounter = 0 Then
                        LoopData.Clear()
                        RecordedData.Clear()
                        MergeWithMap(LoopData, Me, InputMap)
                    End If

                    ls.LoopData.Clear()
                    le.LoopData.Clear()
                    ls.Counter = TimerCounter
                    ls.LoopData = LoopData.Duplicate
                    doc.ExpireSolution()

                    le.CollectData()
                    le.ComputeData()
                    LoopData = le.LoopData.Duplicate
                    If RecordData = True Then
                        DataManagement.RecordData(LoopData, RecordedData, TimerCounter)
                    End If
                    TimerCounter += 1
                    If (SafeStop.ElapsedMilliseconds > TimeOutVal) And (TimeOutVal <> 0) Then
                        ' Pushing the counter past Iterations ends the timed run for all following
                        ' solves.
                        TimerCounter = iterations + 1
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Timeout value reached")
                    End If
                End If
            End If
        End If
        ' The outputs get either the whole recorded history or only the last pass's data.
        If RecordData = True Then
            DispatchWithMap(RecordedData, DA, OutputMap)
        Else
            DispatchWithMap(LoopData, DA, OutputMap)
        End If

        SafeStop.Stop()

    End Sub
#End Region

#Region "Reset"
    ''' <summary>
    ''' Clears the counter and all carried and recorded data, both here and in the linked loop
    ''' components, so the next solve starts at pass 0 with fresh input data.
    ''' </summary>
    Friend Sub RestartLoop()
        TimerCounter = 0
        RecordedData.Clear()
        LoopData.Clear()
        If ls IsNot Nothing Then ls.LoopData.Clear()
        If le IsNot Nothing Then le.LoopData.Clear()
    End Sub
#End Region

#Region "Communication with file"
    Friend Sub OpenFile()
        open.Filter = "Grasshopper definition|*.gh"
        open.Multiselect = False
        open.Title = "Set definition"
        Dim DR As DialogResult = open.ShowDialog(Instances.DocumentEditor)
        If DR = DialogResult.OK Then
            ' The undo point is recorded before the nickname and parameters change.
            RecordUndoEvent("Assign " & IO.Path.GetFileNameWithoutExtension(open.FileName))
            filepath = open.FileName
            Me.NickName = IO.Path.GetFileNameWithoutExtension(filepath)
            OnDisplayExpired(True)
            OpenFromFilepath()
        End If
    End Sub
    ''' <summary>
    ''' Loads the file into a new embedded definition, stores it as bytes for Write, and finds the
    ''' loop components. It then rebuilds this component's inputs and outputs from them, keeping
    ''' only input 0, Iterations.
    ''' </summary>
    Friend Sub OpenFromFilepath()
        Dim sdoc = Instances.ActiveCanvas.Document
        'make sure we are not loading the file which contains the loop - That would cause a recursive loop!
        If (sdoc IsNot Nothing AndAlso sdoc.FilePath IsNot Nothing AndAlso sdoc.FilePath = filepath) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Can't load the file which contains the current file, preventing recursive loading.")
            OnDisplayExpired(True)
            Return
        End If
        If Not doc Is Nothing Then doc.Dispose()
        doc = New GH_Document

        ' Counts the loop components found. The parameters are rebuilt only when the count reaches
        ' 2, meaning both components were found.
        Dim counter As Integer = 0
        doc.FilePath = filepath
        Try
            'read from file and extract the contents
            Dim archive = New GH_Archive()
            If archive.ReadFromFile(filepath) Then
                archive.ExtractObject(doc, "Definition")
                doc.DestroyProxySources()
            Else
                doc = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            doc = Nothing
        End Try

        If doc IsNot Nothing Then
            Dim Arc = New GH_Archive()
            ' The path is cleared before serializing, so the stored bytes carry no file path.
            doc.FilePath = Nothing
            Arc.AppendObject(doc, "Definition")
            docBytes = Arc.Serialize_Binary
            ls = Nothing
            le = Nothing

            For Each obj In (doc.Objects)
                Dim gh_com = TryCast(obj, GH_Component)
                If gh_com IsNot Nothing Then
                    If gh_com.ComponentGuid = GuidsBase.Anemone04.OutOfCoreInput And ls Is Nothing Then
                        ls = CType(gh_com, LoopInput)
                        counter += 1
                    End If

                    If gh_com.ComponentGuid = GuidsBase.Anemone04.OutOfCoreOutput And le Is Nothing Then
                        le = CType(gh_com, LoopOutput)
                        counter += 1
                    End If

                    If Not ls Is Nothing And Not le Is Nothing Then Exit For
                End If
            Next
        Else
            ls = Nothing
            le = Nothing
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to open the document.")
        End If

        If counter = 2 Then
            'generate inputs
            InputMap.Clear()
            ' Removes every input except Iterations at index 0. It works backwards so that the
            ' remaining indices stay valid during removal.
            For i As Integer = Params.Input.Count - 1 To 1 Step -1
                Params.UnregisterInputParameter(Params.Input(i), True)
            Next
            ' Streams from index 2 upward are mirrored. For example, visible loop-input outputs 2
            ' and 3 become inputs 1 and 2, mapped as (1,2) and (2,3). A hidden stream maps to -1.
            For i As Integer = 2 To ls.Params.Output.Count - 1
                If Not ls.Params.Output(i).NickName.Contains(InvisibleNickName) Then
                    Dim param As New Param_GenericObject
                    param.Access = GH_ParamAccess.list
                    param.Name = ls.Params.Output(i).NickName
                    param.NickName = ls.Params.Output(i).NickName
                    param.Optional = True
                    Params.RegisterInputParam(param)
                    ' Params.Input.Count - 1 is the index of the parameter just registered.
                    InputMap.Add(Params.Input.Count - 1, i)
                Else
                    InputMap.Add(-1, i)
                End If
            Next

            'genereate outputs
            OutputMap.Clear()
            ' Every output is removed, since none is fixed.
            For i As Integer = Params.Output.Count - 1 To 0 Step -1
                Params.UnregisterOutputParameter(Params.Output(i), True)
            Next
            ' Same scheme as the inputs: loop-output inputs from index 2 become outputs, or map to
            ' -1 when hidden.
            For i As Integer = 2 To le.Params.Input.Count - 1
                If Not le.Params.Input(i).NickName.Contains(InvisibleNickName) Then
                    Dim param As New Param_GenericObject
                    param.Access = GH_ParamAccess.list
                    param.Name = le.Params.Input(i).NickName
                    param.NickName = le.Params.Input(i).NickName
                    Params.RegisterOutputParam(param)
                    OutputMap.Add(i, Params.Output.Count - 1)
                Else
                    OutputMap.Add(i, -1)
                End If

            Next

        End If
        ' Announces the new parameter layout, then solves again using the new definition.
        Params.OnParametersChanged()
        ExpireSolution(True)
    End Sub
#End Region

#Region "Variable Params"
    ''' <summary>
    ''' Parameters cannot be added or removed by hand. Only OpenFromFilepath changes their layout.
    ''' </summary>
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        Return False
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        Return False
    End Function

    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Grasshopper.Kernel.IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        Dim param As New Param_GenericObject
        param.Access = GH_ParamAccess.list
        param.Name = "Data"
        param.Description = "Data to loop"
        param.NickName = "D0"
        VariableParameterMaintenance()
        Return param
    End Function

    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        VariableParameterMaintenance()
        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance

    End Sub
#End Region

End Class
