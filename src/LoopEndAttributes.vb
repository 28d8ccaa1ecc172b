' Draws the link wire into the Loop End as a dashed line, coloured by which of its two ends are
' selected, instead of the standard wire. It handles only the wire channel. For each source of
' input 0 it builds the curve, sizes the pen to the zoom and picks one of four styles. Wires of
' all other inputs, and all other channels, use the standard drawing.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper
Imports System.Drawing.Drawing2D

Public Class LoopEndAttributes
    Inherits GH_ComponentAttributes

    Public Sub New(owner As LoopEnd)
        MyBase.New(owner)
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As System.Drawing.Graphics, channel As GH_CanvasChannel)
        Select Case channel
            Case GH_CanvasChannel.Wires
                Dim myInputParam As IGH_Param
                ' Input 0 is the link from Loop Start.
                If Owner.Params.Input.Count > 0 Then
                    myInputParam = Owner.Params.Input(0)

                    Dim pInp As PointF = myInputParam.Attributes.InputGrip
                    ' Wires that fall outside the visible canvas are skipped.
                    For Each outputParam As IGH_Param In myInputParam.Sources
                        Dim pOut As PointF = outputParam.Attributes.OutputGrip
                        If Not canvas.Painter.ConnectionVisible(pOut, pInp) Then Continue For


                        Dim connectionPath As GraphicsPath = GH_Painter.ConnectionPath(pOut, pInp, GH_WireDirection.right, GH_WireDirection.left)

                        If connectionPath Is Nothing Then Continue For

                        ' Width is 3 divided by the square root of the zoom, with a floor of 3.
                        ' Zoom 0.25 gives 6, and zoom 4 gives 1.5, which is raised to 3.
                        Dim width As Single = CSng(3.0 / System.Math.Sqrt(canvas.Viewport.Zoom))
                        If width < 3 Then width = 3

                        Dim FadeHalfAlpha As Color = Color.FromArgb(150, Color.Black)
                        Dim selectedColor As Color = Color.FromArgb(255, 128, 210, 50)
                        Dim FadeAlpha As Color = Color.FromArgb(50, Color.Black)
                        Dim GradRect As RectangleF = connectionPath.GetBounds()
                        ' Padding keeps the rectangle nonzero for a perfectly horizontal or
                        ' vertical wire, since the gradient brush needs a nonzero width and
                        ' height.
                        GradRect.Width += 1
                        GradRect.Height += 1

                        ' A parameter with no parent uses its own attributes for the selection
                        ' test. With only the Loop End selected, the gradient fades to green
                        ' towards the end.
                        If myInputParam.Attributes.Parent.Selected And Not If(outputParam.Attributes.Parent, outputParam.Attributes).Selected Then

                            Dim dv As New Vector3d(pInp.X - pOut.X, pInp.Y - pOut.Y, 0)
                            Dim dvx As New Vector3d(1, 0, 0)
                            ' Signed angle in degrees of the wire's straight direction measured
                            ' from the X axis, so the gradient follows the wire.
                            Dim angle As Single = CSng(RhinoMath.ToDegrees(Vector3d.VectorAngle(dvx, dv, Plane.WorldXY)))
                            Dim GradientBrush As New Drawing2D.LinearGradientBrush(GradRect, Color.Transparent, selectedColor, angle)
                            Dim pen2 As New Pen(FadeAlpha, width)
                            Dim pen As Pen = New Pen(GradientBrush, width)
                            pen.DashPattern = {5, 1}
                            pen.DashCap = Drawing2D.DashCap.Triangle
                            pen2.DashPattern = {5, 1}
                            pen2.DashCap = Drawing2D.DashCap.Triangle
                            ' A faint dark dashed pass is drawn first and the gradient is drawn
                            ' over it.
                            graphics.DrawPath(pen2, connectionPath)
                            graphics.DrawPath(pen, connectionPath)
                            GradientBrush.Dispose()
                            pen2.Dispose()
                            pen.Dispose()
                        ElseIf If(outputParam.Attributes.Parent, outputParam.Attributes).Selected And Not myInputParam.Attributes.Parent.Selected Then

                            Dim dv As New Vector3d(pInp.X - pOut.X, pInp.Y - pOut.Y, 0)
                            Dim dvx As New Vector3d(1, 0, 0)
                            Dim angle As Single = CSng(RhinoMath.ToDegrees(Vector3d.VectorAngle(dvx, dv, Plane.WorldXY)))
                            ' With only the source selected, the gradient is turned by 180 degrees
                            ' so the green end lies at the source.
                            Dim GradientBrush As New Drawing2D.LinearGradientBrush(GradRect, Color.Transparent, selectedColor, 180 + angle)
                            Dim pen2 As New Pen(FadeAlpha, width)
                            Dim pen As Pen = New Pen(GradientBrush, width)
                            pen.DashPattern = {5, 1}
                            pen.DashCap = Drawing2D.DashCap.Triangle
                            pen2.DashPattern = {5, 1}
                            pen2.DashCap = Drawing2D.DashCap.Triangle
                            graphics.DrawPath(pen2, connectionPath)
                            graphics.DrawPath(pen, connectionPath)
                            GradientBrush.Dispose()
                            pen2.Dispose()
                            pen.Dispose()
                        ElseIf If(outputParam.Attributes.Parent, outputParam.Attributes).Selected And myInputParam.Attributes.Parent.Selected Then

                            ' With both ends selected, the wire is solid dashed green.
                            Dim pen As New Pen(selectedColor, width)
                            pen.DashPattern = {5, 1}
                            pen.DashCap = Drawing2D.DashCap.Triangle
                            graphics.DrawPath(pen, connectionPath)
                            pen.Dispose()
                        Else
                            ' Standard wire
                            Select Case myInputParam.WireDisplay
                                Case GH_ParamWireDisplay.[default]
                                    Dim pen As New Pen(FadeHalfAlpha, width)
                                    pen.DashPattern = {5, 1}
                                    pen.DashCap = Drawing2D.DashCap.Triangle
                                    graphics.DrawPath(pen, connectionPath)
                                    pen.Dispose()
                                Case GH_ParamWireDisplay.faint
                                    ' Faint and hidden modes hand drawing back to the parameter's
                                    ' own wire rendering.
                                    myInputParam.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                                Case GH_ParamWireDisplay.hidden
                                    If myInputParam.Sources.Count > 0 Then
                                        myInputParam.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                                    End If
                            End Select
                        End If
                        connectionPath.Dispose()
                    Next
                End If

                ' Every input after the link, including Exit, is drawn in the standard way.
                For i As Integer = 1 To Owner.Params.Input.Count - 1
                    Dim inputParam As IGH_Param = Owner.Params.Input(i)
                    inputParam.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                Next
            Case Else
                MyBase.Render(canvas, graphics, channel)
                Return
        End Select
    End Sub
End Class
