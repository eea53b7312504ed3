''' <summary>
''' The homogeneous point (1, x, y, z).
''' </summary>
Public Module Points
    ''' <summary>
    ''' Weight 1 goes in index 0 and x, y, z go in indices 1 to 3, the layout every homogeneous
    ''' check below assumes.
    ''' </summary>
    Public Function P(x As Double, y As Double, z As Double) As Vector
        Dim v As New Vector(4, True)
        v.x(1) = x
        v.x(2) = y
        v.x(3) = z
        Return v
    End Function
End Module

Public Class VectorMatrixTests
    Private Shared Sub Near(a As Vector, b As Vector)
        For i As Integer = 0 To a.x.Length - 1
            Assert.Equal(a.x(i), b.x(i), 9)
        Next
    End Sub

    ''' <summary>
    ''' Reuses the vector Near row by row, so a.x(i) are the rows of the matrix, each compared to 9
    ''' places.
    ''' </summary>
    Private Shared Sub Near(a As Matrix, b As Matrix)
        For i As Integer = 0 To a.x.Length - 1
            Near(a.x(i), b.x(i))
        Next
    End Sub

    <Fact>
    Public Sub FrustumProjectsWithoutDivisionAndInvertsBack()
        Dim fr As New Frustum(1, 10, -2, 3, -1, 2)
        Dim v As Vector = P(0.5, -0.25, 4)
        ' Applying ab and then InvFrustum must return the original point, so the projection is
        ' invertible inside this frustum.
        Near(v, fr.InvFrustum(fr.ab(v)))
        Assert.True(fr = CType(fr.Clone, Frustum))
        ' Equality returns False for Nothing and for an object of another type, instead of
        ' throwing.
        Assert.False(fr = Nothing)
        Assert.False(fr.Equals("frustum"))

        ' Row 0 sets the weight to -z; depth -1 at the near plane and 10 (weight 10) at the far one.
        Dim near1 As Vector = fr.ab(P(0, 0, -1))
        Assert.Equal(1.0, near1.x(0), 9)
        Assert.Equal(-1.0, near1.x(3), 9)
        ' Dividing by the weight would give depth -1/1 = -1 at the near plane and 10/10 = 1 at the
        ' far one. ab leaves that division undone, and the result stays flagged bHomo.
        Dim far1 As Vector = fr.ab(P(0, 0, -10))
        Assert.Equal(10.0, far1.x(0), 9)
        Assert.Equal(10.0, far1.x(3), 9)
        Assert.True(far1.bHomo)
    End Sub

    <Fact>
    Public Sub RotationsAreRightHandedAndAgree()
        ' The axis is not unit length, yet the matrix, the quaternion and both vector paths must
        ' still agree.
        Dim axis As Vector = P(1, -2, 3)
        Dim m As Matrix = New Matrix(4).RotAxisMat(axis, 0.7)
        Near(New Quaternion().RotAxis(axis, 0.7).Rot, m)

        Dim v As Vector = P(0.3, 2, -1)
        Near(m * v, v.RotAxis(axis, 0.7))
        Near(m * v, v.RotAxisQuat(axis, 0.7))
        ' This is the right-handed check: a quarter turn about +z carries +x to +y.
        Near(P(0, 1, 0), New Matrix(4).RotAxisMat(P(0, 0, 1), Math.PI / 2) * P(1, 0, 0))
        ' A zero axis leaves the vector exactly unchanged.
        Assert.Equal(v, v.RotAxis(P(0, 0, 0), 1.0))

        ' A cube face at component 1 = r, wound as SetCube winds it, gets an outward normal.
        Dim t As New Triangle
        ' For this winding, (v1−v0)×(v2−v0) = (0,−2,−2)×(0,0,−2) = (4,0,0), which points away from
        ' the cube centre along +x.
        t.v = {P(1, 1, 1), P(1, -1, -1), P(1, 1, -1)}
        Dim poly As New Polygon(New Local, {t}, 1, 8)
        Near(P(1, 0, 0), poly.v(0).n)
    End Sub

    <Fact>
    Public Sub MatrixInverseHomogeneousAndPosition()
        Dim m As New Matrix(4)
        m = m.RotAxisMat(P(0, 1, 1), 0.4)
        ' Translation is stored in column 0 of rows 1 to 3, and Pos reads it back as P(3, 0, -2).
        m.x(1).x(0) = 3
        m.x(3).x(0) = -2
        Dim det As Double
        Dim inv As Matrix = m.InverseMat(det)
        Near(m.UnitMat, m * inv)
        ' Row 0 stays (1,0,0,0), so expanding along it leaves the determinant of the 3×3 rotation,
        ' which is 1; the translation in column 0 does not change it.
        Assert.Equal(1.0, det, 9)
        Near(P(3, 0, -2), m.Pos)

        ' New Matrix(4) is all zeros, so with a single 1 on the diagonal s is singular. InverseMat
        ' then returns a zero matrix and sets det to 0.
        Dim s As New Matrix(4)
        s.x(1).x(1) = 1
        Assert.Equal(New Matrix(4), s.InverseMat(det))
        Assert.Equal(0.0, det)

        ' Homogeneous divides by the weight and then clears row 0, translation row included.
        Dim w As Matrix = CType(m.Clone, Matrix)
        w.x(0).x(0) = 2
        w.x(0).x(2) = 7
        Dim h As Matrix = w.Homogeneous
        Near(New Vector(4).UnitVec(0), h.x(0))
        ' Every row is divided by the weight 2; for example, the -2 in row 3, column 0 becomes -1.
        Near(m.x(3) / 2, h.x(3))
        ' Pos equals column 0 of m, read here as row 0 of the transpose.
        Near(m.TransposedMat.x(0), m.Pos)
    End Sub

    <Fact>
    Public Sub HomogeneousVectorsKeepTheirWeight()
        Dim a As New Vector(4, True)
        a.x = {2, 1, 2, 2}
        ' Abs uses only indices 1 to 3: sqrt(1+4+4) = 3, ignoring the weight 2.
        Assert.Equal(3.0, a.Abs)
        ' Sums and scalar products keep the left operand's weight, 2.
        Assert.Equal(2.0, (a + P(1, 1, 1)).x(0))
        Assert.Equal(2.0, (a * 3).x(0))
        Dim c As Vector = a.Cross(P(0, 1, 0))
        ' (1,2,2)×(0,1,0) = (−2,0,1), with a's weight 2 in front.
        Assert.Equal({2.0, -2.0, 0.0, 1.0}, c.x)
        ' Division by zero returns a fresh homogeneous vector instead of infinities.
        Assert.Equal(New Vector(4, True), a / 0)
        ' Homogeneous divides by the weight: (2,1,2,2)/2 = (1,0.5,1,1). ToNormal then drops the
        ' weight to give a 3-vector.
        Assert.Equal(P(0.5, 1, 1), a.Homogeneous)
        Assert.Equal({0.5, 1.0, 1.0}, a.ToNormal.x)
        Assert.False(a.ToNormal.bHomo)
        ' NormalVec scales only indices 1 to 3, to (1,2,2)/3, and keeps the weight 2.
        Dim n As Vector = a.NormalVec
        Assert.Equal(2.0, n.x(0))
        Assert.Equal(1.0, n.Abs, 12)
        Assert.Equal(1 / 3, n.x(1), 12)

        ' Plain vectors use every index.
        Dim u As Vector = New Vector(3).UnitVec(0)
        Assert.Equal(1.0, u.Abs)
        ' A zero vector has no direction, so the angle is NaN.
        Assert.True(Double.IsNaN(New Vector(3).Theta(u)))
        Assert.Equal(Math.PI / 2, u.Theta(New Vector(3).UnitVec(2)), 12)
        Assert.Equal(0.0, u.Theta(u * 3))
        ' Projecting onto a zero axis gives a zero vector; projecting (3,4,5) onto u keeps only
        ' the 3.
        Assert.Equal(New Vector(3), u.ProjectAxis(New Vector(3)))
        Dim w As New Vector(3)
        w.x = {3, 4, 5}
        Assert.Equal(u * 3, w.ProjectAxis(u))
        ' e0 × e1 = e2, the right-handed order for plain 3-vectors.
        Assert.Equal(New Vector(3).UnitVec(2), u.Cross(New Vector(3).UnitVec(1)))
    End Sub
End Class
