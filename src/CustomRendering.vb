' Draws the wires feeding a component's inputs on the Grasshopper canvas. Wires into the first
' input get a dashed style whose colouring depends on which end is selected. For each source of
' that input, it builds the wire path between the two grips, sizes the pen from the viewport zoom,
' and picks one of four looks from the selection state of the two ends. Every other input hands
' its wires back to its own attributes for standard rendering. The Graphics objects created for
' each wire are disposed within the same iteration.
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Imports Rhino
Imports Rhino.Geometry


Public Module CustomRendering

    ''' <summary>
    ''' Render custom link wire
    ''' </summary>
    ''' <param name="canvas"></param>
    ''' <param name="graphics"></param>
    ''' <param name="channel"></param>
    Public Sub RenderLinkWire(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel, Owner As GH_Component)
        ' Only input 0 is treated as the link input. A component with no inputs draws nothing
        ' here, and the loop at the end then has nothing to render either.
        If Owner.Params.Input.Count > 0 Then
            Dim linkParameter = Owner.Params.Input(0)
            Dim linkInputGrip = linkParameter.Attributes.InputGrip
            For Each source In linkParameter.Sources
                Dim sourceOutputGrip = source.Attributes.OutputGrip
                ' Wires the painter reports as not visible are skipped before any path or pen is
                ' created.
                If Not canvas.Painter.ConnectionVisible(sourceOutputGrip, linkInputGrip) Then Continue For
                Dim connectionPath = GH_Painter.ConnectionPath(sourceOutputGrip,
                                                               linkInputGrip,
                                                               GH_WireDirection.right,
                                                               GH_WireDirection.left)
                If connectionPath Is Nothing Then Continue For
                'Wire Width
                Dim width = CSng(3.0 / Math.Sqrt(canvas.Viewport.Zoom))
                If width < 3.0F Then
                    width = 3.0F
                End If

                'Wire Color
                Dim wireDefault As Color = GH_Skin.wire_default
                Dim wireSelectedA As Color = GH_Skin.wire_selected_a
                Dim wireSelectedB As Color = GH_Skin.wire_selected_b

                Dim pathBounds = connectionPath.GetBounds()
                ' Padding keeps the rectangle from being zero-sized, since a perfectly horizontal
                ' or vertical wire would have zero height or width and a gradient brush cannot be
                ' built from an empty rectangle.
                pathBounds.Width += 1.0F
                pathBounds.Height += 1.0F

                ' A source parameter with no parent component falls back to its own attributes for
                ' the selection test. The four branches cover: only the link component selected,
                ' only the source selected, both selected, and neither.
                If (linkParameter.Attributes.Parent.Selected And Not If(source.Attributes.Parent, source.Attributes).Selected) Then
                    'Selected
                    Dim sourceVector As New Vector3d(linkInputGrip.X - sourceOutputGrip.X, linkInputGrip.Y - sourceOutputGrip.Y, 0)
                    Dim OXVector As New Vector3d(1, 0, 0)
                    ' The signed angle from +X to the source-to-input vector becomes the gradient
                    ' angle. A source directly left of the input gives 0°, so the colour fades
                    ' from transparent at the source end to wireSelectedA at the link end.
                    Dim direction As Single = CSng(RhinoMath.ToDegrees(Vector3d.VectorAngle(OXVector, sourceVector, Plane.WorldXY)))
                    Dim ltBrush As New LinearGradientBrush(pathBounds, Color.Transparent, wireSelectedA, direction)
                    Dim wire As New Pen(wireSelectedB, width)
                    Dim ltWire As New Pen(ltBrush, width)

                    ' Dash and gap lengths are multiples of the pen width, so at width 3 each dash
                    ' is 15 units and each gap 3 units.
                    ltWire.DashPattern = {5, 1}
                    ltWire.DashCap = DashCap.Triangle
                    wire.DashPattern = {5, 1}
                    wire.DashCap = DashCap.Triangle

                    ' The solid pen is drawn first and the gradient pen over it, so the wire
                    ' blends from plain wireSelectedB at the transparent end toward wireSelectedA.
                    graphics.DrawPath(wire, connectionPath)
                    graphics.DrawPath(ltWire, connectionPath)

                    ltBrush.Dispose()
                    wire.Dispose()
                    ltWire.Dispose()
                ElseIf (If(source.Attributes.Parent, source.Attributes).Selected And Not linkParameter.Attributes.Parent.Selected) Then
                    'Second Selected
                    Dim sourceVector As New Vector3d(linkInputGrip.X - sourceOutputGrip.X, linkInputGrip.Y - sourceOutputGrip.Y, 0)
                    Dim OXVector As New Vector3d(1, 0, 0)
                    Dim direction As Single = CSng(RhinoMath.ToDegrees(Vector3d.VectorAngle(OXVector, sourceVector, Plane.WorldXY)))
                    ' Adding 180° flips the gradient so the opaque end sits at the selected source
                    ' rather than at the link component.
                    Dim ltBrush As New LinearGradientBrush(pathBounds, Color.Transparent, wireSelectedA, 180.0F + direction)
                    Dim wire As New Pen(wireSelectedB, width)
                    Dim ltWire As New Pen(ltBrush, width)

                    ltWire.DashPattern = {5, 1}
                    ltWire.DashCap = DashCap.Triangle
                    wire.DashPattern = {5, 1}
                    wire.DashCap = DashCap.Triangle

                    graphics.DrawPath(wire, connectionPath)
                    graphics.DrawPath(ltWire, connectionPath)

                    ltBrush.Dispose()
                    wire.Dispose()
                    ltWire.Dispose()

                ElseIf (If(source.Attributes.Parent, source.Attributes).Selected And linkParameter.Attributes.Parent.Selected) Then
                    'Entire group selected
                    Dim wire As New Pen(wireSelectedA, width)
                    wire.DashPattern = {5, 1}
                    wire.DashCap = DashCap.Triangle
                    graphics.DrawPath(wire, connectionPath)
                    wire.Dispose()
                Else
                    Select Case linkParameter.WireDisplay
                        Case GH_ParamWireDisplay.default
                            Dim wire As New Pen(wireDefault, width)
                            wire.DashPattern = {5, 1}
                            wire.DashCap = DashCap.Triangle
                            graphics.DrawPath(wire, connectionPath)
                            wire.Dispose()
                        Case GH_ParamWireDisplay.faint
                            ' Faint and hidden display modes skip the dashed pen and use the
                            ' parameter's own wire rendering instead.
                            linkParameter.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                        Case GH_ParamWireDisplay.hidden
                            If linkParameter.Sources.Count > 0 Then
                                linkParameter.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                            End If
                    End Select
                End If

                connectionPath.Dispose()
            Next
        End If

        ' Starting at 1 leaves input 0 to the custom drawing above, while every other input keeps
        ' the standard wire look.
        For i As Integer = 1 To Owner.Params.Input.Count - 1
            Owner.Params.Input(i).Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
        Next
    End Sub

End Module
