Public Class RenderTests
    Private Shared Function Moved(z As Double) As Local
        Dim l As New Local
        Dim m As New Matrix(4)
        m = m.UnitMat
        m.x(3).x(0) = z
        l.lcl.Enqueue(m)
        Return l
    End Function

    Private Shared Function Lit() As Light
        Dim k() As Double = {1.0, 0.0, 0.0}
        Return New Light(Color.FromArgb(64, 64, 64), Color.White, Moved(-5), k, Color.Gray, P(0, 0, 1), True)
    End Function

    Private Shared Function Count(bmp As Bitmap, c As Color) As Integer
        Dim n As Integer = 0
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                Dim q As Color = bmp.GetPixel(x, y)
                If q.A > 0 And q.R > 0 = (c.R > 0) And q.G > 0 = (c.G > 0) And q.B > 0 = (c.B > 0) Then n += 1
            Next
        Next
        Return n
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
        If frustum Then
            r3d = New Render3D(New Local, lines, spheres, New Frustum(1, 20, -1, 1, -1, 1), Lit)
        Else
            r3d = New Render3D(New Local, lines, spheres, 1, 2, Lit)
        End If
        Dim bmp As New Bitmap(200, 200)
        Using g As Graphics = Graphics.FromImage(bmp)
            r3d.Render(g, bmp, 200, 200, 100, 100, True)
        End Using
        Assert.True(Count(bmp, Color.Lime) > 20, "sphere filled with tcol")
        Assert.True(Count(bmp, Color.Red) > 5, "sphere outlined with vcol")
        Assert.True(Count(bmp, Color.Yellow) > 100, "line")
        Assert.True(Count(bmp, Color.White) > 5, "label")
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub LineAndSphereDrawThemselvesWithAGraphics(frustum As Boolean)
        Dim seg() As LineData = {New LineData({P(-1, -1, 0), P(1, 1, 0)}, Color.Yellow, New Material)}
        Dim sd As New SphereData(P(0, 0, 0), 1, Color.Red, Color.Lime, New Material)
        Dim ln As Line
        Dim sp As Sphere
        If frustum Then
            Dim fr As New Frustum(1, 20, -1, 1, -1, 1)
            ln = New Line(Moved(6), seg, fr)
            sp = New Sphere(Moved(4), sd, fr)
        Else
            ln = New Line(Moved(6), seg)
            sp = New Sphere(Moved(4), sd)
        End If
        Dim bmp As New Bitmap(200, 200)
        Using g As Graphics = Graphics.FromImage(bmp)
            sp.Render(New Local, g, 200, 200, 100, 100, True)
            ln.Render(New Local, g, 200, 200, 100, 100, True)
        End Using
        Assert.True(Count(bmp, Color.Lime) > 20, "sphere filled")
        Assert.True(Count(bmp, Color.Red) > 5, "sphere outlined")
        Assert.True(Count(bmp, Color.Yellow) > 5, "line")
    End Sub

    Private Shared Function V(ParamArray c() As Double) As Vector
        Dim r As New Vector(c.Length)
        r.x = c
        Return r
    End Function

    <Fact>
    Public Sub LineClippingKeepsCutsOrDropsSegments()
        Dim r3d As New Render3D
        Dim min As Vector = V(0, 0)
        Dim max As Vector = V(10, 10)
        Dim p0 As Vector = V(1, 1, 5)
        Dim p1 As Vector = V(9, 9, 7)
        Assert.Equal(0, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(1, 1, 5), p0)

        ' Both ends beyond the left edge, or a segment that passes outside a corner.
        Assert.Equal(-1, r3d.LineClipping(V(-5, 1, 0), V(-1, 9, 0), min, max))
        Assert.Equal(-1, r3d.LineClipping(V(-5, 4, 0), V(4, -5, 0), min, max))

        ' One end clipped at the left edge: component 2 follows the segment to the new end.
        p0 = V(-10, 5, 0)
        p1 = V(5, 5, 15)
        Assert.Equal(1, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(0, 5, 10), p0)
        Assert.Equal(V(5, 5, 15), p1)

        ' Both ends clipped, at the bottom and the right edges.
        p0 = V(2, -4, 0)
        p1 = V(14, 8, 24)
        Assert.Equal(1, r3d.LineClipping(p0, p1, min, max))
        Assert.Equal(V(6, 0, 8), p0)
        Assert.Equal(V(10, 4, 16), p1)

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
        Assert.Equal(cyan, off.GetColor(cyan, side, at10, New Material, id, False))

        ' Point light only, at the origin; the side normal is at a right angle (f = 1).
        Dim k() As Double = {1.0, 0.1, 0.0}
        Dim lgt As New Light(Color.Black, Color.White, New Local, k, Color.Black, P(0, 0, 0), True)
        Assert.Equal(Color.FromArgb(0, 128, 128).ToArgb, lgt.GetColor(cyan, side, at10, New Material, id, False).ToArgb)
        Dim flat As Vector = CType(side.Clone, Vector)
        flat.x(0) = 0
        Assert.Equal(cyan, lgt.GetColor(cyan, flat, at10, New Material, id, False))

        ' No attenuation (all-zero coefficients) and a strong ambient term: every channel stops at 255.
        Dim none() As Double = {0.0, 0.0, 0.0}
        lgt = New Light(Color.White, Color.White, New Local, none, Color.White, P(0, 0, 1), True)
        Assert.Equal(Color.White.ToArgb, lgt.GetColor(Color.White, side, at10, New Material, id, False).ToArgb)
    End Sub
End Class
