Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Anemone
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Xunit

''' <summary>
''' Renders the canvas to pixels and checks how the link wire between a loop start and end is drawn,
''' for both loop generations.
''' </summary>
Public Class LinkWireTests
    ''' <summary>The canvas rendered at zoom 2, read along the wire from source to target: "dashed"
    ''' or "plain" (or "none"), then the tone of the wire a quarter and three quarters along.</summary>
    Private Shared Function Look(source As IGH_Param, target As IGH_Param) As String
        Dim canvas = Instances.ActiveCanvas
        canvas.Document = target.OnPingDocument()
        ' At zoom 2 each canvas unit covers two pixels, which is why the sample coordinates below
        ' are doubled.
        canvas.Viewport.Zoom = 2
        Dim picture As New Bitmap(1000, 600)
        Using surface = Graphics.FromImage(picture)
            surface.Clear(Color.White)
            canvas.Render(surface)
        End Using
        ' Rebuilds the wire curve between the two grips in canvas coordinates, leaving to the
        ' right and entering from the left.
        Dim path = GH_Painter.ConnectionPath(source.Attributes.OutputGrip, target.Attributes.InputGrip, GH_WireDirection.right, GH_WireDirection.left)
        path.Flatten()
        Dim samples As New List(Of Color)
        Dim points = path.PathPoints
        For i = 1 To points.Length - 1
            Dim length = Math.Sqrt((points(i).X - points(i - 1).X) ^ 2 + (points(i).Y - points(i - 1).Y) ^ 2)
            ' Samples every half unit along each flattened segment. The darkest pixel of the 3×3
            ' block around each sample (k Mod 3 and k \ 3 give offsets −1 to 1) absorbs
            ' anti-aliasing.
            For t = 0.0 To length Step 0.5
                Dim x = CInt(2 * (points(i - 1).X + (points(i).X - points(i - 1).X) * t / length))
                Dim y = CInt(2 * (points(i - 1).Y + (points(i).Y - points(i - 1).Y) * t / length))
                samples.Add(Enumerable.Range(0, 9).Select(Function(k) picture.GetPixel(x + k Mod 3 - 1, y + k \ 3 - 1)).OrderBy(Function(c) c.GetBrightness()).First())
            Next
        Next
        ' Keeps the middle three fifths of the samples, away from the grips and component bodies;
        ' with 500 samples, that is samples 100 to 399.
        Dim middle = samples.Skip(samples.Count \ 5).Take(samples.Count * 3 \ 5).ToList()
        Dim drawn = middle.Where(Function(c) c.GetBrightness() < 0.95).ToList()
        If drawn.Count = 0 Then Return "none"
        ' Looks at the 20 samples around a fraction of the length, for example samples 115 to 134
        ' for 0.25 of 500. It calls the darkest one green when its green exceeds its red by more
        ' than 40.
        Dim tone = Function(part As Double)
                       Dim window = samples.Skip(CInt(samples.Count * part) - 10).Take(20).Where(Function(c) c.GetBrightness() < 0.95).ToList()
                       Dim c0 = window.OrderBy(Function(c) c.GetBrightness()).First()
                       Return If(c0.G > c0.R + 40, "green", "grey")
                   End Function
        ' Any near-white sample in the middle means the line has gaps, so the wire counts as
        ' dashed.
        Return If(drawn.Count < middle.Count, "dashed ", "plain ") & tone(0.25) & " " & tone(0.75)
    End Function

    <Theory>
    <InlineData(GetType(ClassicLoopStart), GetType(ClassicLoopEnd))>
    <InlineData(GetType(LoopStart), GetType(LoopEnd))>
    Public Sub LinkWireIsDashedAndColouredByTheSelectedEnd(startType As Type, endType As Type)
        Dim ls As GH_Component = Activator.CreateInstance(startType), le As GH_Component = Activator.CreateInstance(endType)
        Place(ls, le)
        ' Moves the end to the right so the wire is long enough to sample.
        le.Attributes.Pivot = New PointF(300, 150)
        Wire(ls.Params.Output(0), le.Params.Input(0))
        Wire(ls.Params.Output(2), le.Params.Input(2))
        Dim link = Function() Look(ls.Params.Output(0), le.Params.Input(0))

        Assert.Equal("dashed grey grey", link())
        ' The data stream wire is plain, and only the link is dashed.
        Assert.Equal("plain grey grey", Look(ls.Params.Output(2), le.Params.Input(2)))
        le.Attributes.Selected = True
        ' Selecting the end turns the half of the link near it green, and selecting the start
        ' turns the other half green.
        Assert.Equal("dashed grey green", link())
        ls.Attributes.Selected = True
        Assert.Equal("dashed green green", link())
        le.Attributes.Selected = False
        Assert.Equal("dashed green grey", link())
        ls.Attributes.Selected = False
        Click(le.Params.Input(0), "Wire display: faint")
        ' The faint display drops both the dashes and the colour, and the hidden display draws
        ' nothing.
        Assert.Equal("plain grey grey", link())
        Click(le.Params.Input(0), "Wire display: hidden")
        Assert.Equal("none", link())
        Click(le.Params.Input(0), "Wire display: default")
        Dim free As New Parameters.Param_GenericObject
        le.OnPingDocument().AddObject(free)
        free.Attributes.Pivot = New PointF(20, 100)
        Wire(free, le.Params.Input(0))
        free.Attributes.Selected = True
        ' A plain source on the link input also gets the dashed wire, and selecting it colours the
        ' half near it.
        Assert.Equal("dashed green grey", Look(free, le.Params.Input(0)))
    End Sub

    <Fact>
    Public Sub LinkParameterMenuHoldsNameMessagesWireDisplayAndDisconnect()
        Dim ls As New LoopStart, le As New LoopEnd
        Place(ls, le).NewSolution(False)
        Wire(ls.Params.Output(0), le.Params.Input(0))
        Dim link = DirectCast(le.Params.Input(0), LinkParameter)

        ' The link parameter's menu holds its name, two empty entries, the three wire display
        ' choices and Disconnect.
        Assert.Equal({"<", "", "", "Wire display: default", "Wire display: faint", "Wire display: hidden", "Disconnect"}, MenuItems(link).Select(Function(i) i.Text))
        Assert.Equal(GH_Exposure.hidden, link.Exposure)
        Click(link, "Disconnect")
        Assert.Equal((0, "Please connect Loop End with Loop Start."), (link.SourceCount, Warnings(le)))
    End Sub
End Class
