' Stand-in for the host (Grasshopper): the canvas that draws a document and takes double-clicks,
' the wire painter and colours, the object layout (attributes) and the menu text box.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

    ''' <summary>A text box inside a menu.</summary>
    Public Class GH_MenuTextBox
        Inherits ToolStripTextBox

        Public Delegate Sub TextChangedEventHandler(sender As GH_MenuTextBox, text As String)
    End Class

    Public NotInheritable Class GH_Skin
        Public Shared wire_default As Color = Color.FromArgb(150, 0, 0, 0)
        Public Shared wire_selected_a As Color = Color.FromArgb(255, 125, 210, 40)
        Public Shared wire_selected_b As Color = Color.FromArgb(50, 0, 0, 0)
    End Class

End Namespace

Namespace Grasshopper.GUI.Canvas

    ''' <summary>
    ''' Only two channels; Grasshopper's canvas also renders others, such as groups and overlays,
    ''' around these.
    ''' </summary>
    Public Enum GH_CanvasChannel
        Wires
        Objects
    End Enum

    Public Enum GH_WireDirection
        left
        right
    End Enum

    ''' <summary>
    ''' Grasshopper's responses also include Capture and Release, which this stub lacks.
    ''' </summary>
    Public Enum GH_ObjectResponse
        Ignore
        Handled
    End Enum

    Public Class GH_CanvasMouseEvent
        Public Sub New(location As PointF)
            CanvasLocation = location
        End Sub
        Public ReadOnly Property CanvasLocation As PointF
    End Class

    ''' <summary>
    ''' Holds only a zoom, so the canvas never pans and canvas point 0,0 is always the control's top
    ''' left; Grasshopper's viewport also has a translation.
    ''' </summary>
    Public Class GH_Viewport
        Public Property Zoom As Single = 1.0F
    End Class

    Public Class GH_Painter
        Private ReadOnly m_canvas As GH_Canvas

        Friend Sub New(canvas As GH_Canvas)
            m_canvas = canvas
        End Sub

        ''' <summary>Whether a wire between the two grips crosses the visible part of the canvas.</summary>
        Public Function ConnectionVisible(a As PointF, b As PointF) As Boolean
            Dim zoom = m_canvas.Viewport.Zoom
            ' An 800 by 600 control at zoom 2 shows canvas units 0 to 400 across and 0 to 300
            ' down.
            Dim visible As New RectangleF(0, 0, m_canvas.Width / zoom, m_canvas.Height / zoom)
            Dim wire = RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X) + 1, Math.Max(a.Y, b.Y) + 1)
            Return visible.IntersectsWith(wire)
        End Function

        ''' <summary>A Bezier wire leaving a in direction da and reaching b from direction db.</summary>
        Public Shared Function ConnectionPath(a As PointF, b As PointF, da As GH_WireDirection, db As GH_WireDirection) As GraphicsPath
            Dim reach = Math.Max(Math.Abs(b.X - a.X) / 2, 20)
            Dim path As New GraphicsPath
            path.AddBezier(a, New PointF(a.X + If(da = GH_WireDirection.right, reach, -reach), a.Y),
                           New PointF(b.X + If(db = GH_WireDirection.right, reach, -reach), b.Y), b)
            Return path
        End Function
    End Class

    ''' <summary>Shows one document: the Wires channel, then the Objects channel, drawn through
    ''' each object's attributes.</summary>
    Public Class GH_Canvas
        Inherits Control

        Private m_document As GH_Document

        Public Sub New()
            Painter = New GH_Painter(Me)
        End Sub

        Public ReadOnly Property Painter As GH_Painter
        Public ReadOnly Property Viewport As New GH_Viewport
        ''' <summary>The surface being drawn on, while the canvas renders.</summary>
        Public Property Graphics As Graphics

        Public Property Document As GH_Document
            Get
                Return m_document
            End Get
            Set(value As GH_Document)
                m_document = value
                Invalidate()
            End Set
        End Property

        Public Sub Render(surface As Graphics)
            If m_document Is Nothing Then Return
            Graphics = surface
            surface.ScaleTransform(Viewport.Zoom, Viewport.Zoom)
            For Each channel In {GH_CanvasChannel.Wires, GH_CanvasChannel.Objects}
                For Each obj In m_document.Objects
                    obj.Attributes.RenderToCanvas(Me, channel)
                Next
            Next
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.White)
            Render(e.Graphics)
        End Sub

        ''' <summary>Hands a double-click to the attributes of the object under the mouse.</summary>
        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            If m_document Is Nothing Then Return
            Dim location As New PointF(e.X / Viewport.Zoom, e.Y / Viewport.Zoom)
            ' The last object whose box holds the point, the one drawn on top, gets the click and
            ' its response is ignored; a click on empty canvas does nothing here, whereas
            ' Grasshopper's canvas opens its component search there.
            Dim hit = m_document.Objects.LastOrDefault(Function(o) o.Attributes.Bounds.Contains(location))
            If hit IsNot Nothing Then hit.Attributes.RespondToMouseDoubleClick(Me, New GH_CanvasMouseEvent(location))
        End Sub
    End Class

End Namespace

Namespace Grasshopper.Kernel.Attributes

    Public MustInherit Class GH_Attributes
        Implements IGH_Attributes

        Protected Sub New(owner As IGH_DocumentObject)
            DocObject = owner
        End Sub

        Public ReadOnly Property DocObject As IGH_DocumentObject Implements IGH_Attributes.DocObject
        Public Property Selected As Boolean Implements IGH_Attributes.Selected
        Public Property Pivot As PointF Implements IGH_Attributes.Pivot

        Public ReadOnly Property InstanceGuid As Guid Implements IGH_Attributes.InstanceGuid
            Get
                Return DocObject.InstanceGuid
            End Get
        End Property

        Public Overridable ReadOnly Property Parent As IGH_Attributes Implements IGH_Attributes.Parent
            Get
                Return Nothing
            End Get
        End Property

        Public MustOverride ReadOnly Property Bounds As RectangleF Implements IGH_Attributes.Bounds

        Public ReadOnly Property InputGrip As PointF Implements IGH_Attributes.InputGrip
            Get
                Return New PointF(Bounds.Left, Bounds.Top + Bounds.Height / 2)
            End Get
        End Property

        Public ReadOnly Property OutputGrip As PointF Implements IGH_Attributes.OutputGrip
            Get
                Return New PointF(Bounds.Right, Bounds.Top + Bounds.Height / 2)
            End Get
        End Property

        Public Sub RenderToCanvas(canvas As GH_Canvas, channel As GH_CanvasChannel) Implements IGH_Attributes.RenderToCanvas
            Render(canvas, canvas.Graphics, channel)
        End Sub

        Protected MustOverride Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)

        Public Overridable Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseDoubleClick
            Return GH_ObjectResponse.Ignore
        End Function

        Protected Shared Sub DrawBox(graphics As Graphics, box As RectangleF, text As String, selected As Boolean)
            Using fill As New SolidBrush(If(selected, Color.FromArgb(200, 230, 170), Color.Gainsboro))
                graphics.FillRectangle(fill, box)
            End Using
            graphics.DrawRectangle(Pens.Black, box.X, box.Y, box.Width, box.Height)
            Using font As New Font(FontFamily.GenericSansSerif, 7)
                graphics.DrawString(text, font, Brushes.Black, box, New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center})
            End Using
        End Sub
    End Class

    ''' <summary>A component's box: inputs down the left, the content box (nickname) in the middle,
    ''' outputs down the right.</summary>
    Public Class GH_ComponentAttributes
        Inherits GH_Attributes

        ''' <summary>
        ''' Fixed sizes: every component box is 140 wide and 20 tall per row of its longer side, so
        ''' three inputs and one output give 140 by 60; Grasshopper sizes components from their text
        ''' instead.
        ''' </summary>
        Private Const Column As Single = 40, Middle As Single = 60, Row As Single = 20

        Public Sub New(owner As GH_Component)
            MyBase.New(owner)
        End Sub

        Public ReadOnly Property Owner As GH_Component
            Get
                Return DirectCast(DocObject, GH_Component)
            End Get
        End Property

        Public Overrides ReadOnly Property Bounds As RectangleF
            Get
                Dim rows = Math.Max(1, Math.Max(Owner.Params.Input.Count, Owner.Params.Output.Count))
                Return New RectangleF(Pivot.X, Pivot.Y, 2 * Column + Middle, rows * Row)
            End Get
        End Property

        Public ReadOnly Property ContentBox As RectangleF
            Get
                Return New RectangleF(Pivot.X + Column, Pivot.Y, Middle, Bounds.Height)
            End Get
        End Property

        ''' <summary>The box of one of the owner's parameters, its share of its side.</summary>
        Friend Function ParamBounds(param As IGH_Param) As RectangleF
            Dim inputs = Owner.Params.Input
            Dim list = If(inputs.Contains(param), inputs, Owner.Params.Output)
            Dim height = Bounds.Height / list.Count
            Dim x = If(list Is inputs, Pivot.X, Pivot.X + Column + Middle)
            Return New RectangleF(x, Pivot.Y + list.IndexOf(param) * height, Column, height)
        End Function

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            If channel = GH_CanvasChannel.Wires Then
                For Each inputParam In Owner.Params.Input
                    inputParam.Attributes.RenderToCanvas(canvas, channel)
                Next
            Else
                DrawBox(graphics, ContentBox, Owner.NickName, Selected)
                For Each param In Owner.Params.Input.Concat(Owner.Params.Output)
                    DrawBox(graphics, ParamBounds(param), param.NickName, Selected)
                Next
            End If
        End Sub
    End Class

    ''' <summary>A parameter's box, inside its component or on its own, and its plain wires.</summary>
    Public Class GH_ParamAttributes
        Inherits GH_Attributes

        Public Sub New(owner As IGH_Param)
            MyBase.New(owner)
        End Sub

        Private ReadOnly Property ParentAttributes As GH_ComponentAttributes
            Get
                Dim component = DirectCast(DocObject, GH_DocumentObject).OwnerComponent
                Return If(component Is Nothing, Nothing, DirectCast(component.Attributes, GH_ComponentAttributes))
            End Get
        End Property

        Public Overrides ReadOnly Property Parent As IGH_Attributes
            Get
                Return ParentAttributes
            End Get
        End Property

        Public Overrides ReadOnly Property Bounds As RectangleF
            Get
                If ParentAttributes Is Nothing Then Return New RectangleF(Pivot.X, Pivot.Y, 60, 20)
                Return ParentAttributes.ParamBounds(DirectCast(DocObject, IGH_Param))
            End Get
        End Property

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Dim param = DirectCast(DocObject, IGH_Param)
            If channel = GH_CanvasChannel.Objects Then
                If ParentAttributes Is Nothing Then DrawBox(graphics, Bounds, param.NickName, Selected)
                Return
            End If
            If param.WireDisplay = GH_ParamWireDisplay.hidden Then Return
            Dim faint = param.WireDisplay = GH_ParamWireDisplay.faint
            ' All wires use the single default colour, faint ones at alpha 40 and width 1, others
            ' at width 3; Grasshopper also styles a wire by the structure of its data and by
            ' selection.
            Using pen As New Pen(If(faint, Color.FromArgb(40, GH_Skin.wire_default), GH_Skin.wire_default), If(faint, 1, 3))
                For Each source In param.Sources
                    Using path = GH_Painter.ConnectionPath(source.Attributes.OutputGrip, InputGrip, GH_WireDirection.right, GH_WireDirection.left)
                        graphics.DrawPath(pen, path)
                    End Using
                Next
            End Using
        End Sub
    End Class

End Namespace
