' Opens a loop. Each solve emits the original input on the first pass and, on later passes, the
' tree that the Loop End wrote into the hidden fourth input, together with the pass counter.
' Counter is advanced after every solve, and the Loop End reads it to decide when to expire this
' component again and when the last pass is reached. An upstream input found blank on expiry, or a
' double-click, sets Counter back to 0.
Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Anemone.GuidsBase.Anemone01

Public Class loopStart_OBSOLETE_01
    Inherits GH_Component
    Public Sub New()
        MyBase.New("Loop Start", "Loop Start", "Start the loop with this one. Double click to re-run.", _
                   "Anemone", "Util")
        Counter = 0
        ' Subscribed in the constructor so that the reset check runs on every expiry, before the
        ' next solve.
        AddHandler Me.SolutionExpired, AddressOf reactionExp
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overrides Sub CreateAttributes()
        m_attributes = New loopStartAttributes_OBSOLETE_01(Me)
    End Sub

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.ik1
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddGenericParameter("Data", "Di", "Data to loop", GH_ParamAccess.tree)
        pManager.AddIntegerParameter("Count", "S", "Number of loops", GH_ParamAccess.item)
        pManager.AddGenericParameter("Trigger", "T", "If you want to run the loop without any data in the Di", GH_ParamAccess.tree)
        ' The Loop End clears and refills this input's volatile data on each pass.
        pManager.AddGenericParameter("", "", "Please leave this one alone, don't input anything.", GH_ParamAccess.tree)
        pManager.Item(0).Optional = True
        pManager.Item(2).Optional = True
        pManager.Item(3).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGenericParameter(">>>", ">>>", "Connect with the Loop End", GH_ParamAccess.item)
        pManager.AddGenericParameter("Data", "Do", "Data to loop", GH_ParamAccess.tree)
        pManager.AddTextParameter("Counter", "C", "Counter", GH_ParamAccess.item)
    End Sub

    Public Shared ReadOnly Property LoopStartID As System.Guid
        Get
            Return GuidsBase.Anemone01.loopStart
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return LoopStartID
        End Get
    End Property

    Friend Property Counter As Integer
    Friend Property StartData As GH_Structure(Of IGH_Goo)
    Friend Property loopNumber As Integer

    'Solution
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        'Get user input
        DA.GetData(1, loopNumber)
        ' Stored one above Count, so Count 3 gives loopNumber 4, and the end stops expiring this
        ' component once Counter reaches 4.
        loopNumber += 1

        'Output data
        StartData = Nothing
        DA.GetDataTree(0, StartData)
        If Me.Counter = 0 Then
            If StartData IsNot Nothing Then
                DA.SetDataTree(1, StartData)
            End If
        ElseIf (Me.Counter < loopNumber + 1) And Me.Counter > 0 Then
            Dim tempTree As GH_Structure(Of IGH_Goo) = Nothing
            DA.GetDataTree(3, tempTree)
            DA.SetDataTree(1, tempTree)
        ElseIf Me.Counter > loopNumber + 1 Then
            Counter = 0
            If StartData IsNot Nothing Then
                DA.SetDataTree(1, StartData)
            End If
        End If
        ' The output shows the pass index before the increment, so the Loop End sees Counter one
        ' higher than the value shown here.
        DA.SetData(2, Counter)
        Counter += 1
    End Sub
    Private Sub reactionExp(sender As Object, e As GH_SolutionExpiredEventArgs)
        ' Guards the three indexed inputs. A blank first source on Data, Count or Trigger resets
        ' Counter, so the next solve starts from the original input.
        If Params.Input.Count > 2 Then
            If Params.Input.Item(0).SourceCount > 0 Then
                If Params.Input.Item(0).Sources.Item(0).Phase = GH_SolutionPhase.Blank Then
                    Counter = 0
                End If
            End If
            If Params.Input.Item(1).SourceCount > 0 Then
                If Params.Input.Item(1).Sources.Item(0).Phase = GH_SolutionPhase.Blank Then
                    Counter = 0
                End If
            End If
            If Params.Input.Item(2).SourceCount > 0 Then
                If Params.Input.Item(2).Sources.Item(0).Phase = GH_SolutionPhase.Blank Then
                    Counter = 0
                End If
            End If
        End If
    End Sub
End Class
