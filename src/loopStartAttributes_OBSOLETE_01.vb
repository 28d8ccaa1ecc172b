' Gives the Loop Start a double-click action: a double-click inside the component body resets its
' Counter to 0 and expires it, so the loop reruns from the original input. Clicks elsewhere are
' ignored here.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes

Public Class loopStartAttributes_OBSOLETE_01
    Inherits GH_ComponentAttributes

    Public Sub New(owner As loopStart_OBSOLETE_01)
        MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If Me.ContentBox.Contains(e.CanvasLocation) Then
            Dim loopstart As loopStart_OBSOLETE_01 = DirectCast(Owner, loopStart_OBSOLETE_01)
            loopstart.Counter = 0
            loopstart.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
        End If
        Return GH_ObjectResponse.Ignore
    End Function
End Class
