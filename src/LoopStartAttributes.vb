' Canvas attributes for a LoopStart: double-clicking inside the component body expires its
' solution and recomputes.
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI


Public Class LoopStartAttributes
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As LoopStart)
        MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If ContentBox.Contains(e.CanvasLocation) Then
            Dim loopStart As LoopStart = CType(Owner, LoopStart)

            loopStart.ExpireSolution(True)

            Return GH_ObjectResponse.Handled
        End If
        ' Returning Ignore lets default handling deal with double-clicks outside the content box,
        ' such as on the grips.
        Return GH_ObjectResponse.Ignore
    End Function


End Class
