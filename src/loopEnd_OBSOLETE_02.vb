' Closes a loop opened by a paired loop-start component. Each solve gathers the data streams into
' one tree whose first path element is the stream index. It hands that tree back to the loop
' start's first input and expires the loop start, so the two re-solve in turn until the loop
' start's loopNumber is reached or Exit is true. The iteration counter and a Clicked reset request
' are shared with the loop start. Menu modes choose between output on every iteration or only at
' the end, and between the current data or a record of all iterations. Double-clicking pauses the
' loop and replays the stored data.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization
Imports Rhino.Geometry

Public Class loopEnd_OBSOLETE_02
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

    ''' <summary>
    ''' Current iteration's data with every branch path prefixed by its stream index, e.g. D1's
    ''' branch {0;2} is held at {1;0;2}; this tree goes back to the loop start and is the output
    ''' when not recording.
    ''' </summary>
    Friend Property AnyData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Record of all iterations while recording is on, keyed {stream; iteration; original path};
    ''' cleared when a run starts at iteration zero or when the record option is toggled.
    ''' </summary>
    Dim recData As New GH_Structure(Of IGH_Goo)

    ''' <summary>
    ''' Toggled by a double-click; while true, SolveInstance only replays stored data, and a pending
    ''' reset request waits.
    ''' </summary>
    Friend Property pause As Boolean = False
    ''' <summary>
    ''' Mode caption shown under the component and saved with the file; Read derives itemchk and
    ''' recchk from it, so the four strings must match those used in outputSwitch and recordSwitch.
    ''' </summary>
    Dim msg As String = "Constant output"
    Dim itemchk As Boolean = False
    Dim recchk As Boolean = False
    ''' <summary>
    ''' Iterations done so far; copied to the loop start's Counter after each step and compared with
    ''' its loopNumber.
    ''' </summary>
    Friend Property countEnd As Integer
    Dim ls As loopStart_OBSOLETE_02
    ''' <summary>
    ''' Last Exit value read. Once true, the counter stops rising and the loop start is no longer
    ''' expired; later solves also skip merging new input until a reset sets it back to False.
    ''' </summary>
    Dim stopLoop As Boolean

#Region "Component Constructor"
    'Component. Name, nickname, description, category, subcategory
    Public Sub New()
        MyBase.New("Loop End", "Loop End",
            "End the loop with this one. Double click to pause the loop.",
            "Anemone", "Util")

        Message = msg
        NickName = "Loop End"
    End Sub
#End Region

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As System.Drawing.Bitmap
        Get
            Return My.Resources.ik2
        End Get
    End Property

    'Write
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        ' Only the caption and pause state are stored; the two menu flags are rebuilt from the
        ' caption on reading.
        writer.SetString("state", msg)
        writer.SetBoolean("pausedState", pause)

        Return MyBase.Write(writer)
    End Function

    'Read
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

        msg = reader.GetString("state")
        pause = reader.GetBoolean("pausedState")

        If pause = False Then
            NickName = "Loop End"
        Else
            NickName = "Loop Paused"
        End If

        ' A caption matching none of the four modes leaves both flags as they were.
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
        Message = msg

        Return MyBase.Read(reader)
    End Function

#Region "Special Element Control"
    'Attributes
    Public Overrides Sub CreateAttributes()
        ' These attributes add the double-click pause toggle.
        m_attributes = New loopEndAttributes_OBSOLETE_02(Me)
    End Sub

    'Pop-up
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)
        ' The check marks reflect the flags, so they stay in step with the caption.
        Menu_AppendItem(menu, "Output after the last", AddressOf outputSwitch, True, itemchk)
        Menu_AppendItem(menu, "Record data", AddressOf recordSwitch, True, recchk)

    End Sub

    'Setup
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

        ' Input order is fixed: 0 links to the loop start, 1 is Exit, data streams start at 2; the
        ' offsets 2 and 3 used elsewhere depend on it.
        pManager.AddGenericParameter("<<<", "<<<", "Connect with the Loop Start", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Exit", "E", "Set to true to exit the loop", GH_ParamAccess.item, False)
        pManager.AddGenericParameter("Data_0", "D0", "Data to loop", GH_ParamAccess.tree)

        Params.Input(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGenericParameter("Data_0", "D0", "Data after the loop", GH_ParamAccess.tree)
    End Sub

    'GUID
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return GuidsBase.Anemone02.loopEnd
        End Get
    End Property

#End Region

#Region "Actual solution"
    'This region loop through the begin and end to give real page of data.
    'The structure of the data is what we really focused on.

    'The solution
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        ' Cleared on every solve so a loop start disconnected since the last solve is not used;
        ' findstart sets it again only for exactly one source.
        ls = Nothing

        If Params.Input(0).SourceCount = 1 Then
            'Finding the loop start with all the connection. BOOM!
            Dim doc As GH_Document = OnPingDocument()
            If doc Is Nothing Then Return

            findstart(doc)
        ElseIf Params.Input(0).SourceCount = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Please connect Loop End with Loop Start.")
            Return
        ElseIf Params.Input(0).SourceCount > 1 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Please connect Loop End with only ONE (eins, uno, un, so, jeden) Loop Start.")
            Return
        End If

        If ls Is Nothing Then Return
        ' The loop start's output count must equal this component's input count, or the streams
        ' would not pair up, so nothing is solved.
        If Not ls.Params.Output.Count = Params.Input.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Loop Start and Loop End must have the same amount of data streams (D inputs/outputs).")
            Return
        End If

        ' While paused, Clicked is left set and the reset waits until the loop resumes.
        If ls.Clicked And Not pause Then
            If pause = False Then
                ls.Clicked = False
            End If
            ' Reset: clear the tree injected into the loop start, zero both counters and the exit
            ' flag, and expire the loop start so a new run begins; this solve sets no outputs.
            ls.Params.Input(0).ClearData()
            ls.Counter = 0
            countEnd = 0
            stopLoop = False
            ls.ExpireSolution(True)
            Return
        End If

        ' Paused: the counter is not touched and the loop start is not expired, so iteration halts
        ' until unpaused.
        If pause Then
            Name = "Loop Paused"
            NickName = "Loop Paused"

            If recchk Then
                If recData IsNot Nothing Then
                    dispatchInputData(recData, DA, 0)
                End If
            Else
                If AnyData IsNot Nothing Then
                    dispatchInputData(AnyData, DA, 0)
                End If
            End If
            Return
        End If

        ' A run starting at iteration zero discards the previous run's record.
        If countEnd = 0 And recchk = True Then
            recData.Clear()
        End If

        ' Rebuilt on every solve from input 2 onward.
        AnyData.Clear()
        If stopLoop = False Then
            mergeInputData(AnyData, DA, 2)
        End If

        'Once outputs's data tree equals to input's data tree.
        'The loop will stop.
        DA.GetData(1, stopLoop)

        'Sorting the data
        Dim temp As GH_Structure(Of IGH_Goo)
        Dim i, k As Integer
        Dim pth, pthEnd As GH_Path

        'record sorting
        If recchk Then

            ' Each path is rewritten as {stream; iteration; rest}: path {1;0;3} at countEnd 2 has
            ' its first element k=1 culled to {0;3}, then gets 2 and 1 prepended, giving
            ' {1;2;0;3}.
            temp = AnyData.Duplicate
            For i = 0 To temp.Paths.Count - 1
                pth = New GH_Path(temp.Paths(i))
                pthEnd = New GH_Path(temp.Paths(i))
                k = pth.Dimension(0)

                pth = pth.CullFirstElement
                pth = pth.PrependElement(countEnd)
                pth = pth.PrependElement(k)
                If temp IsNot Nothing Then
                    ' A path already recorded is skipped, so re-solving the same iteration adds no
                    ' duplicate branches.
                    If Not recData.PathExists(pth) Then
                        recData.AppendRange(temp.Branch(pthEnd), pth)
                    End If
                End If


            Next


        End If

        'Make sure the data stream is transported to the lsatart again
        If countEnd < ls.loopNumber Then

            If countEnd > 0 And stopLoop = False Then
                Name = "Running..."
                NickName = "Running..."
            ElseIf countEnd > 0 And stopLoop = True Then
                Name = "Loop End"
                NickName = "Loop End"
            End If

            ' With Exit true the count freezes, so the limit branch below is not reached by this
            ' path.
            If Not stopLoop Then
                countEnd = countEnd + 1
            End If

            ' Feeds the current data back as the loop start's input for the next iteration.
            CopyTreeToStartParameter()
            ' In an "Output last" mode no outputs are set while iterating.
            If Not itemchk Then
                If recchk Then
                    If recData IsNot Nothing Then
                        dispatchInputData(recData, DA, 0)
                    End If
                Else
                    If AnyData IsNot Nothing Then
                        dispatchInputData(AnyData, DA, 0)
                    End If
                End If
            End If

            ls.Counter = countEnd

            If stopLoop = False Then
                'Conditions are met, expire the loop start so we can come back home
                ls.ExpireSolution(True)
            End If

        ElseIf countEnd >= ls.loopNumber Then

            ' Limit reached: output is set in every mode, recorded or current data depending on
            ' the record flag.
            If recchk Then
                If recData IsNot Nothing Then
                    dispatchInputData(recData, DA, 0)
                End If
            Else
                If AnyData IsNot Nothing Then
                    dispatchInputData(AnyData, DA, 0)
                End If
            End If

            Name = "Loop End"
            NickName = "Loop End"

        End If

    End Sub
#End Region

#Region "Data processing"

    ''' <summary>
    ''' Packs input trees from firstInd onward into one tree, prefixing each path with the stream
    ''' number (input index minus firstInd): input 3's branch {0;2} becomes {1;0;2}. An input with
    ''' no branches gets a single null item at {stream;0}, so the stream still has a branch.
    ''' </summary>
    Private Sub mergeInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, firstInd As Integer)

        For list = firstInd To Params.Input.Count - 1
            Dim data As GH_Structure(Of IGH_Goo) = Nothing
            da.GetDataTree(list, data)

            If data IsNot Nothing Then
                If data.PathCount > 0 Then
                    For p = 0 To data.PathCount - 1
                        Dim gp As New GH_Path(data.Paths(p))
                        gp = gp.PrependElement(list - firstInd)
                        struct.AppendRange(data.Branch(p), gp)
                    Next
                Else
                    Dim gp As New GH_Path(0)
                    gp = gp.PrependElement(list - firstInd)
                    struct.Append(Nothing, gp)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Reverses mergeInputData: walks the paths in order, collects branches with the first element
    ''' stripped, and writes each group to output firstInd plus that element. It relies on paths of
    ''' one stream being adjacent; an empty tree sets no output.
    ''' </summary>
    Private Sub dispatchInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, firstInd As Integer)

        Dim strOut As New GH_Structure(Of IGH_Goo)
        Dim curInd As Integer = 0

        For p = 0 To struct.PathCount - 1
            Dim gp, curPath As GH_Path
            gp = New GH_Path(struct.Paths(p))
            curPath = New GH_Path(gp)

            'Make sure the index is correct.
            If curPath.Dimension(0) = curInd = False And p > 0 Then
                ' The test above reads as (Dimension(0) = curInd) = False, so the collected stream
                ' is written whenever the leading index changes from the previous one.
                da.SetDataTree(firstInd + curInd, strOut)
                curInd = curPath.Dimension(0)
                strOut.Clear()
            End If

            'Only modify the copy of the original path.
            gp = gp.CullFirstElement

            ' The branch is looked up by its full path but stored under the stripped one.
            strOut.AppendRange(struct.Branch(curPath), gp)

            ' The final path flushes the last stream, which no index change would trigger.
            If p = struct.PathCount - 1 Then
                da.SetDataTree(firstInd + curInd, strOut)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Replaces the loop start's first-input data with AnyData and marks it Collected, so this tree
    ''' is kept rather than gathered again from its sources.
    ''' </summary>
    Private Sub CopyTreeToStartParameter()
        Dim param = ls.Params.Input(0)
        Dim [structure] = TryCast(param.VolatileData, GH_Structure(Of IGH_Goo))

        [structure].Clear()
        If AnyData IsNot Nothing Then
            [structure].MergeStructure(AnyData)
        End If

        param.Phase = GH_SolutionPhase.Collected
    End Sub

    ''' <summary>
    ''' Flips only the output-last half of the mode; the record half is kept.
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
        Message = msg
        OnDisplayExpired(True)
    End Sub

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
        Message = msg
        ' Switching the record mode starts from an empty record.
        recData.Clear()
        OnDisplayExpired(True)
    End Sub

    ''' <summary>
    ''' Accepts only a source named "&gt;&gt;&gt;" whose owning object is this loop start type;
    ''' otherwise ls stays Nothing and SolveInstance returns quietly.
    ''' </summary>
    Private Sub findstart(ByVal doc As GH_Document)
        If Params.Input(0).SourceCount = 1 Then
            If Params.Input(0).Sources(0).Name = ">>>" Then
                Dim obj As IGH_DocumentObject = Params.Input(0).Sources(0).Attributes.Parent.DocObject
                ls = TryCast(obj, loopStart_OBSOLETE_02)
            End If
        End If
    End Sub
#End Region

#Region "Share code with Loop End"
    ''' <summary>
    ''' Inputs may only be appended after the last one; outputs are never added directly.
    ''' </summary>
    Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean _
  Implements IGH_VariableParameterComponent.CanInsertParameter
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            If index < Params.Input.Count Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Only the last input may be removed, and never the first three (&lt;&lt;&lt;, Exit, D0).
    ''' </summary>
    Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean _
    Implements IGH_VariableParameterComponent.CanRemoveParameter
        If side = GH_ParameterSide.Output Then
            Return False
        Else
            If index < Params.Input.Count - 1 Then
                Return False
            ElseIf index <= 2 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param _
      Implements IGH_VariableParameterComponent.CreateParameter
        ' Adds a matching output two positions lower, since outputs lack the two fixed inputs.
        Params.RegisterOutputParam(New Param_GenericObject(), index - 2)

        ' The empty nickname marks the new input for naming in VariableParameterMaintenance.
        Return New Param_GenericObject() With {
            .NickName = String.Empty
            }
    End Function

    Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean _
      Implements IGH_VariableParameterComponent.DestroyParameter
        ' Drops the last output to mirror the removed input, and asks the loop start for a reset
        ' on the next solve.
        Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
        If ls IsNot Nothing Then
            ls.Clicked = True
        End If
        Return True
    End Function

    Public Sub VariableParameterMaintenance() _
      Implements IGH_VariableParameterComponent.VariableParameterMaintenance

        For i = 2 To Params.Input.Count - 1
            Dim param = Params.Input.Item(i)
            If param.NickName = String.Empty Then
                ' Uses the input count, not i, so with inputs <<<, Exit, D0 and a new one (count
                ' 4) the new one becomes D1.
                param.NickName = "D" & Params.Input.Count - 3
                param.Name = "Data_" & Params.Input.Count - 3
            End If

            param.Description = "Data to loop"
            param.Access = GH_ParamAccess.tree
            param.Optional = False
        Next

        ' Outputs must number exactly two fewer than inputs.
        If Not Params.Output.Count + 2 = Params.Input.Count Then
            RepairParameterMatching()
        End If

        'Make sure input and output have them same nicknames and descriptions
        For i = 0 To Params.Output.Count - 1
            Params.Output.Item(i).Name = Params.Input.Item(i + 2).Name
            Params.Output.Item(i).NickName = Params.Input.Item(i + 2).NickName
            Params.Output.Item(i).Description = "Data to loop"
        Next

    End Sub

    Private Sub RepairParameterMatching()
        ' Adds or removes outputs at the end until the counts match.
        While Not Params.Output.Count + 2 = Params.Input.Count
            If Params.Output.Count + 2 < Params.Input.Count Then
                Params.RegisterOutputParam(New Param_GenericObject)
            Else
                Params.UnregisterOutputParameter(Params.Output.Item(Params.Output.Count - 1))
            End If
        End While

        ' The counts now match, so this call does not come back here.
        VariableParameterMaintenance()
    End Sub
#End Region

End Class

Public Class loopEndAttributes_OBSOLETE_02
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As loopEnd_OBSOLETE_02)
        MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        ' Only double-clicks inside the body toggle pause; others are left to the canvas.
        If MyBase.ContentBox.Contains(e.CanvasLocation) Then
            Dim loopEnd As loopEnd_OBSOLETE_02 = DirectCast(Owner, loopEnd_OBSOLETE_02)
            loopEnd.pause = Not loopEnd.pause
            ' Expiring re-solves at once, so the pause or resume takes effect right away.
            loopEnd.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
        End If
        Return GH_ObjectResponse.Ignore
    End Function

End Class
