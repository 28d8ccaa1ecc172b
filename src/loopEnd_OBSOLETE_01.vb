' Closes a loop that a Loop Start component opens. On each solve it finds the connected start and
' reads the tree that came round the loop. It then writes that tree into the start's fourth input
' and expires the start again until the start's Counter reaches its loopNumber. Output either
' follows every pass or only the last one. It can also gather every pass into one tree whose paths
' are prefixed by the pass index.
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Anemone.GuidsBase.Anemone01

Public Class loopEnd_OBSOLETE_01
    Inherits GH_Component
    Private _AnyData As GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Record of every pass, kept across solves; it is cleared only when the start's Counter is 1,
    ''' the first pass of a run.
    ''' </summary>
    Dim recData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Set by CopyTreeToStartParameter when the start's Counter equals its loopNumber, read later
    ''' in the same solve, then reset to False.
    ''' </summary>
    Dim last As Boolean
    ''' <summary>
    ''' Display label that also encodes both switches; it is the only state saved, and Read rebuilds
    ''' itemchk and recchk from it.
    ''' </summary>
    Dim msg As String = "Constant output"
    Dim itemchk As Boolean = False
    Dim recchk As Boolean = False
    Dim ls As loopStart_OBSOLETE_01

    Public Sub New()
        MyBase.New("Loop End", "Loop End", "End the loop with this one.", _
                    "Anemone", "Util")
        Me.Message = msg
    End Sub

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


    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        writer.SetString("state", msg)
        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        msg = reader.GetString("state")
        ' A label matching none of the four cases leaves both flags at their current values but
        ' still becomes the Message.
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

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)
        Menu_AppendItem(menu, "Output after the last", AddressOf outputSwitch, True, itemchk)
        Menu_AppendItem(menu, "Record data", AddressOf recordSwitch, True, recchk)
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddGenericParameter("<<<", "<<<", "Connect with the Loop Start", GH_ParamAccess.item)
        pManager.AddGenericParameter("Data", "Di", "Data to loop", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGenericParameter("Data", "Do", "Data after the loop", GH_ParamAccess.tree)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return GuidsBase.Anemone01.loopEnd
        End Get
    End Property

    Friend Property AnyData As GH_Structure(Of IGH_Goo)
        Get
            Return _AnyData
        End Get
        Set(value As GH_Structure(Of IGH_Goo))
            _AnyData = value
        End Set
    End Property

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        'Find Start component
        ls = Nothing
        ' With zero or several sources on the <<< input no start is searched for, so ls stays
        ' Nothing and the solve ends without output.
        If Me.Params.Input.Item(0).SourceCount = 1 Then
            Dim doc As GH_Document = Me.OnPingDocument
            If doc Is Nothing Then
                Exit Sub
            Else
                findStart(doc)
            End If
        End If

        If ls Is Nothing Then
            Exit Sub
        Else

            ' The start increments Counter after its own solve, so 1 here means the end sees the
            ' first pass; clearing here keeps records of an earlier run out of this one.
            If ls.Counter = 1 Then
                recData.Clear()
            End If
            Me.Message = msg

            'Data output
            AnyData = Nothing
            ' At Counter 0 nothing is read, so Nothing is passed on and an empty tree is fed back
            ' to the start.
            If ls.Counter > 0 Then
                DA.GetDataTree(1, AnyData)
            End If
            ' Must run before the output block, because it sets last, which decides whether the
            ' 'last' modes emit anything.
            CopyTreeToStartParameter()
            'Output on every run or only after the last one
            If recchk = False Then
                If itemchk = False Then
                    DA.SetDataTree(0, AnyData)
                Else
                    If last Then
                        DA.SetDataTree(0, AnyData)
                    End If
                End If
                'recording data of each run
            ElseIf recchk = True Then
                ' Works on a copy so that prepending paths leaves the tree just handed to the
                ' start unchanged. For example, on Counter 3 a branch {0;1} is stored under
                ' {2;0;1}.
                Dim Gtree As New GH_Structure(Of IGH_Goo)
                If AnyData IsNot Nothing Then Gtree = AnyData.Duplicate
                For i As Integer = 0 To Gtree.Paths.Count - 1
                    Dim newPath As GH_Path = New GH_Path(Gtree.Paths(i))
                    Dim oldPath As GH_Path = New GH_Path(Gtree.Paths(i))
                    newPath = newPath.PrependElement(ls.Counter - 1)
                    If Gtree IsNot Nothing Then
                        recData.AppendRange(Gtree.Branch(oldPath), newPath)
                    End If
                Next i
                If itemchk = False Then
                    If Not recData Is Nothing Then
                        DA.SetDataTree(0, recData)
                    End If
                Else
                    If last Then
                        If recData IsNot Nothing Then
                            DA.SetDataTree(0, recData)
                        End If
                    End If
                End If
            End If
            last = False
        End If
    End Sub

    ''' <summary>
    ''' Feeds this pass's result back by replacing the start's hidden input data directly, then
    ''' decides whether another pass is needed. With Count 3 the start's loopNumber is 4. The start
    ''' is therefore expired while Counter is 1, 2 or 3, and last is set at 4, giving four passes
    ''' recorded under indices 0 to 3.
    ''' </summary>
    Private Sub CopyTreeToStartParameter()
        Dim jParam As IGH_Param = ls.Params.Input(3)
        Dim jData As GH_Structure(Of IGH_Goo) = TryCast(jParam.VolatileData, GH_Structure(Of IGH_Goo))
        jData.Clear()

        If AnyData IsNot Nothing Then
            jData.MergeStructure(AnyData)
        End If

        ' Marks the parameter's data as already collected so the start's next solve reads the tree
        ' just merged in.
        jParam.Phase = GH_SolutionPhase.Collected
        If ls.Counter < ls.loopNumber Then
            ls.ExpireSolution(True)
        ElseIf ls.Counter = ls.loopNumber Then
            last = True
        Else
            last = False
        End If
    End Sub
    ''' <summary>
    ''' Flips only the 'last' half of the label, keeps the record half, and toggles itemchk to
    ''' match.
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
        Me.OnDisplayExpired(True)
    End Sub
    ''' <summary>
    ''' Flips only the record half of the label and toggles recchk to match.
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
        Me.OnDisplayExpired(True)
    End Sub
    ''' <summary>
    ''' The start is identified through its &gt;&gt;&gt; output: the instance id of that output's
    ''' parent component is looked up among the document's objects. ls is set only if that object is
    ''' a loopStart_OBSOLETE_01.
    ''' </summary>
    Private Sub findStart(ByVal doc As GH_Document)
        Dim gtGuids As New List(Of Guid)
        If Params.Input.Item(0).SourceCount = 1 Then
            If Params.Input.Item(0).Sources.Item(0).Name = ">>>" Then
                gtGuids.Add(Params.Input.Item(0).Sources.Item(0).Attributes.Parent.InstanceGuid)
            End If
        End If
        If gtGuids.Count = 1 Then
            For i As Integer = 0 To doc.Objects.Count - 1
                Dim obj As IGH_DocumentObject = doc.Objects(i)
                If gtGuids.Contains(obj.InstanceGuid) Then
                    ls = TryCast(obj, loopStart_OBSOLETE_01)
                    Exit For
                End If
            Next i
        End If
    End Sub

End Class
