Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Public Class RunLoopAttributes
    Inherits GH_ComponentAttributes

    Public Sub New(owner As RunLoop)
        MyBase.New(owner)
    End Sub
    ''' <summary>
    ''' A double-click inside the body resets only TimerCounter. The next timer-mode solve then
    ''' clears the carried and recorded data and starts again at pass 0.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If MyBase.ContentBox.Contains(e.CanvasLocation) Then
            Dim comp As RunLoop = CType(Me.Owner, RunLoop)
            comp.TimerCounter = 0
            Return GH_ObjectResponse.Handled
        End If
        Return GH_ObjectResponse.Ignore
    End Function

End Class
