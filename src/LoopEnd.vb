' Runs the loop that a Loop Start feeds, by copying the whole document and solving the copy once
' per iteration. On each solve it finds its single Loop Start, then copies the document and finds
' both components again in the copy by their instance ids. It detaches the copy's outer wires,
' then repeatedly expires the copied start and collects the copied end. The end's data is fed back
' into the start each pass. When the loop stops, the final data, or the per-iteration history if
' recording is on, goes to this component's outputs.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Public Class LoopEnd
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Private Fields"
    ''' <summary>
    ''' Loop time limit in milliseconds; 0 means no limit. It is saved with the file and edited from
    ''' the context menu.
    ''' </summary>
    Private TimeOutVal As Long = 0
    ''' <summary>
    ''' True only on the copy made inside SolveInstance, so that copy never starts a nested loop of
    ''' its own.
    ''' </summary>
    Friend Incept As Boolean = False
    Private result As Double
    ''' <summary>
    ''' Working data for the current solve; after the loop it holds the copy's final iteration.
    ''' </summary>
    Private LoopData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Per-iteration history, filled only while RecordData is on and cleared at the start of every
    ''' solve.
    ''' </summary>
    Private RecordedData As New GH_Structure(Of IGH_Goo)
    Private RecordData As Boolean = False
    ''' <summary>
    ''' Measures the whole loop against TimeOutVal; it restarts before each loop run.
    ''' </summary>
    Private SafeStop As New System.Diagnostics.Stopwatch
    Private MyLoopStart As LoopStart = Nothing
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New("Fast Loop End", "FastLoopEnd", "Loop End", "Anemone", "Fast")
    End Sub
#End Region

#Region "IUI Members"
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.SpeedyLoopEnd
        End Get
    End Property

    Public Overrides Sub CreateAttributes()
        m_attributes = New LoopEndAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.Loop_End_Fast
        End Get
    End Property
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)

        ' The sub menu holds a label and an editable box that shows the current limit.
        Dim TimeOptions As ToolStripMenuItem = Menu_AppendItem(menu, "Set timeout value", Nothing, My.Resources.stop20x20morph)
        Menu_AppendItem(TimeOptions.DropDown, "Timeout value in milliseconds", Nothing, False, False)
        Menu_AppendTextItem(TimeOptions.DropDown, CStr(TimeOutVal), AddressOf TimeKeyDown, AddressOf TimeTextChange, True)

        Menu_AppendSeparator(menu)

        Menu_AppendItem(menu, "Record data", Sub(obj, args)
                                                 RecordSwitch()
                                             End Sub, True, RecordData)
    End Sub

    ''' <summary>
    ''' Lets only the top-row digits, the keypad digits and Backspace through, so the box can only
    ''' hold a non-negative whole number. KeyData includes modifier keys, so Shift with a digit
    ''' falls outside the ranges and is blocked.
    ''' </summary>
    Private Sub TimeKeyDown(sender As Object, e As KeyEventArgs)
        Dim SuppressKey As Boolean = True

        If e.KeyData >= Keys.D0 And e.KeyData <= Keys.D9 Then SuppressKey = False
        If e.KeyData = Keys.Back Then SuppressKey = False
        If e.KeyData >= Keys.NumPad0 And e.KeyData <= Keys.NumPad9 Then SuppressKey = False

        e.SuppressKeyPress = SuppressKey
    End Sub

    Private Sub TimeTextChange(sender As Grasshopper.GUI.GH_MenuTextBox, text As String)
        Dim tmp As Long = 0
        ' Empty or unparsable text sets the limit to 0, which turns the timeout off.
        If Long.TryParse(text, tmp) Then
            TimeOutVal = tmp
        Else
            TimeOutVal = 0
        End If
    End Sub

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        writer.SetBoolean("RecordData", RecordData)
        writer.SetInt64("TimeOutVal", TimeOutVal)
        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' The flag is read before the base state so that UpdateMessage shows the loaded mode
        ' straight away.
        RecordData = reader.GetBoolean("RecordData")
        TimeOutVal = reader.GetInt64("TimeOutVal")
        UpdateMessage()
        Return MyBase.Read(reader)
    End Function

#End Region

#Region "Properties"

#End Region

#Region "Register I/O"
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddParameter(New LinkParameter)
        ' Input 0 is the link wire from Loop Start and input 1 is Exit. Data streams begin at
        ' index 2, an offset used by every parameter method below.
        pManager.AddBooleanParameter("Exit", "E", "Set to true to exit the loop", GH_ParamAccess.item, False)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)

        Params.Input(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Expiring the start reruns the whole loop, so the output switches between final data and
    ''' recorded history. LoopStart is set only by FindStart, so before the first solve this toggles
    ''' the mode without rerunning.
    ''' </summary>
    Private Sub RecordSwitch()
        RecordData = Not RecordData
        UpdateMessage()
        If LoopStart IsNot Nothing Then LoopStart.ExpireSolution(True)
    End Sub

    Private Sub UpdateMessage()
        ' Set component message
        If RecordData Then
            Message = "Record"
        Else
            Message = ""
        End If
        OnDisplayExpired(True)
    End Sub
#End Region

#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        If FindStart() = False Then Return

        LoopData.Clear()
        RecordedData.Clear()

        DataManagement.MergeInputData(LoopData, DA, 2, Me)

        ' The real component runs the loop; a copy (Incept True) skips straight to dispatching.
        If Incept = False Then
            SafeStop.Restart()

            ' Relies on the duplicate keeping instance ids, so the two lookups below find the
            ' copies of this pair.
            Dim myNewDoc As GH_Document = GH_Document.DuplicateDocument(OnPingDocument())

            Dim MyInceptLoopStart As LoopStart = myNewDoc.FindObject(MyLoopStart.InstanceGuid, False)
            Dim MyInceptLoopEnd As LoopEnd = myNewDoc.FindObject(InstanceGuid, False)

            MyInceptLoopEnd.Incept = True
            MyInceptLoopStart.NumOfLoop = MyLoopStart.NumOfLoop
            MyInceptLoopEnd.LoopData.Clear()
            ' Seeds the copied start with the data the real start gathered from its own inputs.
            MyInceptLoopStart.LoopData = LoopStart.LoopData.Duplicate()

            ' Removing the copy's end outputs and start inputs cuts it off from the rest of the
            ' copy. The start keeps its link and data outputs, so both components still report
            ' matching stream counts, and CalledByLoopEnd stops it reading its removed inputs.
            For i As Integer = MyInceptLoopEnd.Params.Output.Count - 1 To 0 Step -1
                MyInceptLoopEnd.Params.UnregisterOutputParameter(MyInceptLoopEnd.Params.Output(i), True)
            Next
            For i As Integer = MyInceptLoopStart.Params.Input.Count - 1 To 0 Step -1
                MyInceptLoopStart.Params.UnregisterInputParameter(MyInceptLoopStart.Params.Input(i), True)
            Next

            Dim stopLoop As Boolean = False
            ' The bounds are inclusive, so NumOfLoop 3 runs passes 0, 1, 2 and 3, four in all. An
            ' iteration count of 0 still runs one pass.
            For i As Integer = 0 To MyInceptLoopStart.NumOfLoop Step 1
                MyInceptLoopStart.Counter = i
                MyInceptLoopEnd.LoopData.Clear()
                MyInceptLoopStart.CalledByLoopEnd = True
                MyInceptLoopStart.ExpireSolution(False)
                ' Pulls in the results of the copied start's pass, including the Exit value read
                ' below.
                MyInceptLoopEnd.CollectData()

                ' Get value of Exit input parameter
                Dim eVal As GH_Structure(Of GH_Boolean) = MyInceptLoopEnd.Params.Input(1).VolatileData
                If eVal IsNot Nothing AndAlso eVal.DataCount > 0 Then
                    ' Only the first Exit value counts; with no Exit data stopLoop keeps its last
                    ' value.
                    Dim ghbool As GH_Boolean = eVal.Branch(0)(0)
                    If ghbool IsNot Nothing Then
                        stopLoop = ghbool.Value
                    End If
                End If

                ' Overload without DA: reads the copied end's own data inputs (index 2 on) after
                ' CollectData.
                DataManagement.MergeInputData(MyInceptLoopEnd.LoopData, 2, MyInceptLoopEnd)

                ' If RecordData is toggled, record this iteration of data
                If RecordData Then
                    DataManagement.RecordData(MyInceptLoopEnd.LoopData, RecordedData, i)
                End If

                ' Feedback step: this pass's end data becomes the next pass's start data.
                MyInceptLoopStart.LoopData.Clear()
                MyInceptLoopStart.LoopData = MyInceptLoopEnd.LoopData.Duplicate()

                ' Checked after the data is copied, so an exceeded limit keeps the pass that
                ' overran. With a limit of 500 and 520 ms elapsed, the loop warns and ends.
                If SafeStop.ElapsedMilliseconds > TimeOutVal And TimeOutVal <> 0 Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Timeout value reached")
                    Exit For
                End If

                ' Exit is tested last, so the pass that set it is still kept and recorded.
                If stopLoop Then Exit For
            Next

            Incept = False
            ' The duplicate is taken before the copy is cleared and disposed.
            LoopData = MyInceptLoopEnd.LoopData.Duplicate()
            MyInceptLoopEnd.LoopData.Clear()
            MyInceptLoopStart.LoopData.Clear()
            myNewDoc.Dispose()
        End If

        If RecordData Then
            DataManagement.DispatchInputData(RecordedData, DA, 0)
        Else
            DataManagement.DispatchInputData(LoopData, DA, 0)
        End If

        SafeStop.Stop()
    End Sub
#End Region

#Region "Additional"
    Friend Property LoopStart As LoopStart
        Get
            Return MyLoopStart
        End Get
        Set(value As LoopStart)
            MyLoopStart = value
        End Set
    End Property

    Private Function FindStart() As Boolean
        Dim KeepGoing As Boolean = True

        MyLoopStart = Nothing
        ' Exactly one link source is needed, and its parent must be a Loop Start, matched by
        ' component id.
        If Params.Input(0).SourceCount = 1 Then
            ' Locate the start of the loop
            If Params.Input(0).Sources(0).Attributes.Parent IsNot Nothing AndAlso Params.Input(0).Sources(0).Attributes.Parent.DocObject.ComponentGuid = GuidsBase.Anemone04.SpeedyLoopStart Then
                MyLoopStart = TryCast(Params.Input(0).Sources(0).Attributes.Parent.DocObject, LoopStart)
            End If

            If MyLoopStart Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Could not recognize Loop Start.")
                KeepGoing = False
            End If
        ElseIf Params.Input(0).SourceCount = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with Loop Start.")
            KeepGoing = False
        Else
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with only ONE (eins, uno, un, so, jeden) Loop Start.")
            KeepGoing = False
        End If

        ' Start outputs (link, counter, streams) must equal end inputs (link, Exit, streams). A
        ' start with D0 and D1 has 4 outputs, so an end with only D0 (3 inputs) is rejected.
        If MyLoopStart IsNot Nothing AndAlso MyLoopStart.Params.Output.Count <> Params.Input.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
            KeepGoing = False
        End If

        Return KeepGoing
    End Function
#End Region

#Region "Params"
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        ' LoopEnd can insert extra input parameters at indices 2+
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            ' Inserting is allowed only at index 2 or later, so the link and Exit inputs stay
            ' first.
            If index > 1 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        ' LoopEnd can NOT remove minimum input parameters below this index
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            ' Removing needs index 2 or later and more than 3 inputs, so at least one data stream
            ' always remains.
            If index > 1 And Params.Input.Count > 3 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        Dim p As New Param_GenericObject With {
            .NickName = "D0",
            .Name = "Data",
            .Access = GH_ParamAccess.list
            }

        ' Adds the matching output: input index 3 becomes output index 1. The returned parameter
        ' is a separate object, used for the input side.
        Params.RegisterOutputParam(p, index - 2)

        Return New Param_GenericObject With {
            .NickName = "D0",
            .Name = "Data",
            .Access = GH_ParamAccess.list
        }
    End Function

    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        ' Removes the output paired with the removed input, using the same offset of 2.
        Params.UnregisterOutputParameter(Params.Output(index - 2))
        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
        Naming.FixInputNicknames(Params, 2)
        Naming.FixOutputNicknames(Params, 0)

        ' The rule is outputs = inputs − 2; with 5 inputs and 2 outputs, one output is added.
        If Params.Output.Count + 2 <> Params.Input.Count Then
            RepairParameterMatching()
        End If
    End Sub

    Private Sub RepairParameterMatching()
        ' Adds or drops trailing outputs until the rule holds. The call to
        ' VariableParameterMaintenance afterwards reruns the nickname fixes; it does not recurse
        ' again because the counts now match.
        Do
            If Params.Output.Count + 2 = Params.Input.Count Then
                Exit Do
            ElseIf Params.Output.Count + 2 < Params.Input.Count Then
                Params.RegisterOutputParam(New Param_GenericObject)
            Else
                Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
            End If
        Loop
        VariableParameterMaintenance()
    End Sub
#End Region

End Class
