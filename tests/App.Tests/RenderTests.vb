''' <summary>
''' Renders small scenes into off-screen bitmaps and checks them by counting pixels. Moved gives a
''' Local holding one identity matrix with x(3).x(0) = z, which by Matrix's layout shifts along
''' component 3, and Drawn runs Render3D on a 300 by 300 bitmap centred at (150, 150). Several tests
''' draw the same objects twice, once through Render3D and once through their own Render with a
''' Graphics, and compare where the colours land. Others call LineClipping, SeqCode, Light.GetColor
''' and MouseCamera directly and check exact results.
''' </summary>
Public Class RenderTests
    ''' <summary>
    ''' Column 0 holds the translation, so setting row 3 of it moves everything placed with this
    ''' Local by z along component 3; only one matrix is queued.
    ''' </summary>
    Private Shared Function Moved(z As Double) As Local
        Dim l As New Local
        Dim m As New Matrix(4)
        m = m.UnitMat
        m.x(3).x(0) = z
        l.lcl.Enqueue(m)
        Return l
    End Function

    ''' <summary>
    ''' A new Light on each call, placed with Moved(-5), so no test changes a light that another
    ''' test uses.
    ''' </summary>
    Private Shared Function Lit() As Light
        Dim k() As Double = {1.0, 0.0, 0.0}
        Return New Light(Color.FromArgb(64, 64, 64), Color.White, Moved(-5), k, Color.Gray, P(0, 0, 1), True)
    End Function

    ''' <summary>
    ''' Matches a channel pattern, not an exact colour: a pixel with A &gt; 0 counts when R, G and B
    ''' are nonzero exactly where c's are. Shaded lime (0, 90, 0) counts as Lime, and White matches
    ''' any pixel with all three channels set. The points come out in row-major order, so two lists
    ''' are equal only when the same pixels match.
    ''' </summary>
    Private Shared Function Pixels(bmp As Bitmap, c As Color) As List(Of Point)
        Dim r As New List(Of Point)
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                Dim q As Color = bmp.GetPixel(x, y)
                If q.A > 0 And q.R > 0 = (c.R > 0) And q.G > 0 = (c.G > 0) And q.B > 0 = (c.B > 0) Then r.Add(New Point(x, y))
            Next
        Next
        Return r
    End Function

    Private Shared Function Count(bmp As Bitmap, c As Color) As Integer
        Return Pixels(bmp, c).Count
    End Function

    Private Shared Function Drawn(r3d As Render3D) As Bitmap
        Dim bmp As New Bitmap(300, 300)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' The Graphics is disposed before the bitmap is returned, so everything drawn is in
            ' it.
            r3d.Render(g, bmp, 300, 300, 150, 150, True)
        End Using
        Return bmp
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub RendersLinesSpheresAndLabels(frustum As Boolean)
        Dim seg() As LineData = {New LineData({P(-20, 0, 0), P(20, 0, 0)}, Color.Yellow, New Material)}
        Dim lines As New MyQueue(Of Line)
        lines.Enqueue(New Line(Moved(6), seg, New Gravity.Label("L")))
        Dim spheres As New MyQueue(Of Sphere)
        spheres.Enqueue(New Sphere(Moved(6), New SphereData(P(2, 1, 0), 1, Color.Red, Color.Lime, New Material)))
        Dim r3d As Render3D
        ' Both Render3D constructors must pass the same assertions.
        If frustum Then
            r3d = New Render3D(New Local, lines, spheres, New Frustum(1, 20, -1, 1, -1, 1), Lit)
        Else
            r3d = New Render3D(New Local, lines, spheres, 1, 2, Lit)
        End If
        Dim bmp As Bitmap = Drawn(r3d)
        Assert.True(Count(bmp, Color.Lime) > 20, "sphere filled with tcol")
        Assert.True(Count(bmp, Color.Red) > 5, "sphere outlined with vcol")
        Assert.True(Count(bmp, Color.Yellow) > 100, "line")
        Assert.True(Count(bmp, Color.White) > 5, "label")
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub LineSphereAndPolygonDrawThemselvesWithAGraphics(frustum As Boolean)
        Dim seg() As LineData = {New LineData({P(1, 0, 0), P(3, 1, 0)}, Color.Yellow, New Material)}
        Dim sd As New SphereData(P(0, 0, 0), 1, Color.Red, Color.Lime, New Material)
        Dim tri() As Triangle = {New Triangle({P(-3, 0, 0), P(-2, 2, 0), P(-1, 0, 0)}, P(0, 0, -1), Color.Blue, Color.Magenta, New Material)}
        Dim ln As Line
        Dim sp As Sphere
        Dim pg As Polygon
        If frustum Then
            Dim fr As New Frustum(1, 20, -1, 1, -1, 1)
            ln = New Line(Moved(6), seg, fr)
            sp = New Sphere(Moved(4), sd, fr)
            pg = New Polygon(Moved(6), tri, fr)
        Else
            ln = New Line(Moved(6), seg)
            sp = New Sphere(Moved(4), sd)
            pg = New Polygon(Moved(6), tri)
        End If
        ' The sphere is drawn first, so the line and the polygon can cover parts of it; each call
        ' uses a new 200 by 200 bitmap.
        Dim draw = Function(s As Sphere, l As Line, q As Polygon) As Bitmap
                       Dim bmp As New Bitmap(200, 200)
                       Using g As Graphics = Graphics.FromImage(bmp)
                           s.Render(New Local, g, 200, 200, 100, 100, True)
                           l.Render(New Local, g, 200, 200, 100, 100, True)
                           q.Render(New Local, g, 200, 200, 100, 100, True)
                       End Using
                       Return bmp
                   End Function
        Dim shot As Bitmap = draw(sp, ln, pg)
        Assert.True(Count(shot, Color.Lime) > 20, "sphere filled")
        Assert.True(Count(shot, Color.Red) > 5, "sphere outlined")
        Assert.True(Count(shot, Color.Yellow) > 5, "line")
        Assert.True(Count(shot, Color.Magenta) > 20, "polygon filled")

        ' Copies keep the projection, so they draw the same picture.
        Dim copy As Bitmap = draw(CType(sp.Clone, Sphere), CType(ln.Clone, Line), CType(pg.Clone, Polygon))
        ' Exact position lists for three colours; Red is not compared.
        For Each c As Color In {Color.Lime, Color.Yellow, Color.Magenta}
            Assert.Equal(Pixels(shot, c), Pixels(copy, c))
        Next
    End Sub

    Private Shared Function V(ParamArray c() As Double) As Vector
        Dim r As New Vector(c.Length)
        ' The new vector uses c itself as its array, and its length is c.Length.
        r.x = c
        Return r
    End Function

    <Fact>
    Public Sub LineClippingKeepsCutsOrDropsSegments()
        Dim r3d As New Render3D
        Dim min As Vector = V(0, 0)
        ' Only components 0 and 1 are tested against the rectangle from (0, 0) to (10, 10);
        ' component 2 moves along the segment.
        Dim max As Vector = V(10, 10)
        Dim p0 As Vector = V(1, 1, 5)
        Dim p1 As Vector = V(9, 9, 7)
        ' 0 means both ends are inside, and p0 keeps its values.
        Assert.Equal(0, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(1, 1, 5), p0)

        ' Both ends beyond the left edge, or a segment that passes outside a corner.
        Assert.Equal(-1, r3d.LineClipping(V(-5, 1, 0), V(-1, 9, 0), min, max))
        ' This segment lies on x + y = -1, which passes below and left of the corner (0, 0), so no
        ' point of it is inside.
        Assert.Equal(-1, r3d.LineClipping(V(-5, 4, 0), V(4, -5, 0), min, max))

        ' One end clipped at the left edge: component 2 follows the segment to the new end.
        p0 = V(-10, 5, 0)
        p1 = V(5, 5, 15)
        ' x reaches 0 at t = 10 / 15 = 2/3, where component 2 is 0 + 15 × 2/3 = 10, giving (0, 5,
        ' 10); p1 is inside and stays as it is.
        Assert.Equal(1, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(0, 5, 10), p0)
        Assert.Equal(V(5, 5, 15), p1)

        ' Both ends clipped, at the bottom and the right edges.
        p0 = V(2, -4, 0)
        p1 = V(14, 8, 24)
        ' Direction (12, 12, 24): y reaches 0 at t = 1/3, giving (6, 0, 8), and x reaches 10 at t
        ' = 2/3, giving (10, 4, 16).
        Assert.Equal(1, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(6, 0, 8), p0)
        Assert.Equal(V(10, 4, 16), p1)

        ' x below the minimum gives LEFT and y above the maximum gives BOTTOM, so a larger y means
        ' lower; (11, -1) gives RIGHT and TOP.
        Assert.Equal(Edge.LEFT Or Edge.BOTTOM, CType(r3d.SeqCode(V(-1, 11), min, max), Edge))
        Assert.Equal(Edge.RIGHT Or Edge.TOP, CType(r3d.SeqCode(V(11, -1), min, max), Edge))
    End Sub

    <Fact>
    Public Sub LightColourFallsWithDistanceAndClampsAt255()
        Dim cyan As Color = Color.Cyan
        Dim side As Vector = P(1, 0, 0)
        Dim at10 As Vector = P(0, 0, 10)
        Dim id As Matrix = New Matrix(4).UnitMat
        Dim off As New Light()
        ' A Light made with no arguments returns the colour it was given.
        Assert.Equal(cyan, off.GetColor(cyan, side, at10, New Material, id, False))

        ' Point light only, at the origin; the side normal is at a right angle (f = 1).
        Dim k() As Double = {1.0, 0.1, 0.0}
        Dim lgt As New Light(Color.Black, Color.White, New Local, k, Color.Black, P(0, 0, 0), True)
        ' With these numbers green and blue drop from 255 to 128 and red stays 0.
        Assert.Equal(Color.FromArgb(0, 128, 128).ToArgb, lgt.GetColor(cyan, side, at10, New Material, id, False).ToArgb)
        Dim flat As Vector = CType(side.Clone, Vector)
        flat.x(0) = 0
        ' Only component 0 differs from side, and the colour comes back unchanged.
        Assert.Equal(cyan, lgt.GetColor(cyan, flat, at10, New Material, id, False))

        ' No attenuation (all-zero coefficients) and a strong ambient term: every channel stops at 255.
        Dim none() As Double = {0.0, 0.0, 0.0}
        lgt = New Light(Color.White, Color.White, New Local, none, Color.White, P(0, 0, 1), True)
        ' Every channel stops at 255 instead of going past it.
        Assert.Equal(Color.White.ToArgb, lgt.GetColor(Color.White, side, at10, New Material, id, False).ToArgb)
    End Sub

    <Fact>
    Public Sub Render3DWithoutALightDrawsUnlitColours()
        Dim seg() As LineData = {New LineData({P(-3, -2, 0), P(3, -2, 0)}, Color.Yellow, New Material)}
        Dim lines As New MyQueue(Of Line)
        lines.Enqueue(New Line(Moved(6), seg))
        Dim tri() As Triangle = {New Triangle({P(-3, 0, 0), P(-2, 2, 0), P(-1, 0, 0)}, P(0, 0, -1), Color.Blue, Color.Magenta, New Material)}
        Dim polys As New MyQueue(Of Polygon)
        polys.Enqueue(New Polygon(Moved(6), tri))
        Dim spheres As New MyQueue(Of Sphere)
        spheres.Enqueue(New Sphere(Moved(6), New SphereData(P(2, 1, 0), 1, Color.Red, Color.Lime, New Material)))
        ' This constructor takes no Light, so the fills must keep their plain tcol colours.
        Dim bmp As Bitmap = Drawn(New Render3D(New Local, lines, polys, spheres, New Frustum(1, 30, -1, 1, -1, 1)))
        Assert.True(Count(bmp, Color.Yellow) > 50, "line")
        Assert.True(Count(bmp, Color.Magenta) > 50, "polygon filled with tcol, unlit")
        Assert.True(Count(bmp, Color.Lime) > 50, "sphere filled with tcol, unlit")
    End Sub

    <Fact>
    Public Sub LineDepthFollowsTheLineWhicheverWayItRuns()
        ' The line runs from depth 4 on the right to depth 8 on the left, crossing a magenta
        ' triangle at depth 6 whose right part lies behind it.
        Dim tri() As Triangle = {New Triangle({P(0, -2, 0), P(2, 2, 0), P(4, -2, 0)}, P(0, 0, -1), Color.Blue, Color.Magenta, New Material)}
        Dim polys As New MyQueue(Of Polygon)
        polys.Enqueue(New Polygon(Moved(6), tri))
        ' Each call builds a new line queue but reuses polys, so the two calls differ only in the
        ' order of the line's ends.
        Dim yellow = Function(a As Vector, b As Vector) As Integer
                         Dim lines As New MyQueue(Of Line)
                         lines.Enqueue(New Line(Moved(6), {New LineData({a, b}, Color.Yellow, New Material)}))
                         Return Count(Drawn(New Render3D(New Local, lines, polys, New MyQueue(Of Sphere), New Frustum(1, 30, -1, 1, -1, 1))), Color.Yellow)
                     End Function
        Dim rightToLeft As Integer = yellow(P(3, 0, -2), P(-3, 0, 2))
        Assert.True(rightToLeft > 100, "the whole line shows")
        ' An exact match shows that the depth tested against the triangle does not depend on which
        ' end comes first.
        Assert.Equal(yellow(P(-3, 0, 2), P(3, 0, -2)), rightToLeft)
    End Sub

    <Fact>
    Public Sub TriangleCutByTheTopEdgeFillsWhereGdiFillsIt()
        ' The top vertex lies far above the picture.
        Dim tri() As Triangle = {New Triangle({P(-2, -2, 0), P(0, 12, 0), P(2, -2, 0)}, P(0, 0, -1), Color.Blue, Color.Magenta, New Material)}
        ' One Frustum for both renders, so Render3D and pg.Render project the triangle the same
        ' way.
        Dim fr As New Frustum(1, 30, -1, 1, -1, 1)
        Dim pg As New Polygon(Moved(6), tri, fr)
        Dim polys As New MyQueue(Of Polygon)
        polys.Enqueue(pg)
        Dim r3d As List(Of Point) = Pixels(Drawn(New Render3D(New Local, New MyQueue(Of Line), polys, New MyQueue(Of Sphere), fr)), Color.Magenta)
        Dim gdi As New Bitmap(300, 300)
        Using g As Graphics = Graphics.FromImage(gdi)
            pg.Render(New Local, g, 300, 300, 150, 150, True)
        End Using
        ' Render3D's magenta pixels that the polygon's own GDI drawing also covered; GDI may fill
        ' any colour there, so only A > 0 is tested.
        Dim inGdi As Integer = r3d.Where(Function(q) gdi.GetPixel(q.X, q.Y).A > 0).Count
        Assert.True(r3d.Count > 5000, "filled")
        ' For example, 6000 filled pixels need more than 5880 of them inside GDI's fill.
        Assert.True(inGdi > r3d.Count * 0.98, inGdi & " of " & r3d.Count & " where GDI fills")
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub SphereAndLineAgreeWithRender3DAboutUp(frustum As Boolean)
        Dim fr As New Frustum(1, 30, -1, 1, -1, 1)
        Dim seg() As LineData = {New LineData({P(-3, 1, 0), P(3, 1, 0)}, Color.Yellow, New Material)}
        Dim sd As New SphereData(P(0, 1, 0), 0.5, Color.Red, Color.Lime, New Material)
        Dim ln As Line = If(frustum, New Line(Moved(5), seg, fr), New Line(Moved(5), seg))
        Dim sp As Sphere = If(frustum, New Sphere(Moved(5), sd, fr), New Sphere(Moved(5), sd))
        Dim bmp As New Bitmap(300, 300)
        Using g As Graphics = Graphics.FromImage(bmp)
            sp.Render(New Local, g, 300, 300, 150, 150, True)
            ln.Render(New Local, g, 300, 300, 150, 150, True)
        End Using
        Dim spheres As New MyQueue(Of Sphere)
        spheres.Enqueue(sp)
        Dim ref As Bitmap = Drawn(If(frustum, New Render3D(New Local, spheres, fr, Lit), New Render3D(New Local, spheres, 1, 2, Lit)))
        ' Pixels are listed row by row, so the first yellow point lies on the line's top row.
        Dim lineY As Integer = Pixels(bmp, Color.Yellow)(0).Y
        Dim gdi As List(Of Point) = Pixels(bmp, Color.Lime)
        Dim r3d As List(Of Point) = Pixels(ref, Color.Lime)
        ' The line lies at component 1 = +1, and a row above 150 means positive component 1 is
        ' drawn upward.
        Assert.True(lineY < 150, "line above the centre")
        Assert.InRange(lineY, gdi.Min(Function(q) q.Y), gdi.Max(Function(q) q.Y))
        ' The mean row of the GDI sphere must fall inside the rows Render3D fills, so both draw
        ' the sphere on the same side of the centre.
        Assert.InRange(CInt(gdi.Average(Function(q) q.Y)), r3d.Min(Function(q) q.Y), r3d.Max(Function(q) q.Y))
    End Sub

    <Fact>
    Public Sub MiddleDragPansTheVersion2CameraSoTheSceneFollowsTheCursor()
        ' Slot 0 turns the camera a quarter turn about its view axis, slot 1 sets it 5 back.
        Dim cmr As New Local
        Dim m As Matrix = New Matrix(4).UnitMat
        ' UnitVec(3) of a homogeneous 4-vector is (1, 0, 0, 1), so the axis is component 3.
        ' RotAxisMat returns a new matrix and leaves m as the identity.
        cmr.lcl.Enqueue(m.RotAxisMat(New Vector(4, True).UnitVec(3), Math.PI / 2))
        ' m is changed only after the rotation is queued, so slot 1 holds the shift alone.
        m.x(3).x(0) = -5
        cmr.lcl.Enqueue(m)
        Dim seg() As LineData = {New LineData({P(-1, 0, 0), P(1, 0, 0)}, Color.Yellow, New Material)}
        Dim lines As New MyQueue(Of Line)
        ' The line and sphere use an empty Local, so only cmr places them on screen.
        lines.Enqueue(New Line(New Local, seg))
        Dim spheres As New MyQueue(Of Sphere)
        spheres.Enqueue(New Sphere(New Local, New SphereData(P(0, 1, 0), 0.5, Color.Red, Color.Lime, New Material)))
        Dim shot = Function() Drawn(New Render3D(cmr, lines, spheres, New Frustum(1, 30, -1, 1, -1, 1), Lit))
        Dim before As Bitmap = shot()

        Dim mc As New MouseCamera(New Matrix(4).UnitMat, 300, 300)
        mc.MouseDown(Nothing, New MouseEventArgs(MouseButtons.Middle, 1, 150, 150, 0))
        mc.UpdateFrame2(cmr, 0, 1)
        ' A press with no move must leave the picture where it was.
        Assert.Equal(Pixels(before, Color.Yellow), Pixels(shot(), Color.Yellow))
        ' The cursor moves from the centre to near the top-right corner of the 300 by 300 frame.
        mc.MouseMove(Nothing, New MouseEventArgs(MouseButtons.Middle, 0, 290, 10, 0))
        mc.UpdateFrame2(cmr, 0, 1)
        Dim after As Bitmap = shot()
        For Each c As Color In {Color.Yellow, Color.Lime}
            Dim b0 As List(Of Point) = Pixels(before, c)
            Dim b1 As List(Of Point) = Pixels(after, c)
            Assert.True(b1.Average(Function(q) q.X) > b0.Average(Function(q) q.X) + 5, c.Name & " moves right")
            ' Both the line and the sphere must follow the cursor by more than 5 pixels on
            ' average, rightward and upward.
            Assert.True(b1.Average(Function(q) q.Y) < b0.Average(Function(q) q.Y) - 5, c.Name & " moves up")
        Next
    End Sub
End Class
