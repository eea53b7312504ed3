Public Class ValueTypeTests
    ''' <summary>
    ''' A homogeneous 4-vector with index 3 set, which is the z axis in the (weight, x, y, z) layout
    ''' these tests use.
    ''' </summary>
    Private Shared ReadOnly Z As Vector = New Vector(4, True).UnitVec(3)

    Private Shared Sub Near(a As Quaternion, b As Quaternion)
        For i As Integer = 0 To 3
            Assert.Equal(a.q.x(i), b.q.x(i), 12)
        Next
    End Sub

    <Fact>
    Public Sub QuaternionsRotateAndInterpolate()
        Dim id As New Quaternion(1, 0, 0, 0)
        Dim q90 As Quaternion = id.RotAxis(Z, Math.PI / 2)
        Dim turned As Vector = q90.Rot * New Vector(4, True).UnitVec(1)
        ' A quarter turn about z carries the x axis (1,1,0,0) to the y axis and keeps weight 1.
        ' Rounding to 12 places turns tiny residues into exact zeros.
        Assert.Equal({1.0, 0.0, 1.0, 0.0}, Array.ConvertAll(turned.x, Function(d) Math.Round(d, 12)))

        Dim q45 As Quaternion = id.RotAxis(Z, Math.PI / 4)
        Near(q45, id.Slerp(q90, 0.5))
        ' The raw midpoint of id and q90 has length cos(π/8) ≈ 0.924, so matching q45 requires
        ' Lerp to return a unit quaternion.
        Near(q45, id.Lerp(q90, 0.5))
        ' Equal endpoints leave a zero angle between them, so any t must return that endpoint.
        Near(q90, q90.Slerp(q90, 0.3))
        ' -q90 is the same turn: the blend takes the shorter arc to it.
        Near(q45, id.Slerp(q90 * -1.0, 0.5))
        Near(q45, id.Slerp2(q90, 0.5))
        Near(q90, q90.Slerp2(q90, 0.3))
        Near(id, q90 * q90.Inverse)

        ' Log form: the blend of no turn and a quarter turn is an eighth turn.
        Dim ln0 As New LnQuaternion
        Near(q45, ln0.Lerp(ln0.RotAxis(Z, Math.PI / 2), 0.5))
        ' The array form, with one target and weight 0.5, must agree with the pairwise Lerp.
        Near(q45, ln0.Lerp(0, {ln0.RotAxis(Z, Math.PI / 2)}, {0.5}))
        Near(id, ln0.Lerp(ln0, 0.5))
    End Sub

    <Fact>
    Public Sub XorShiftIntegersStayInTheirRange()
        Dim mr As New MyRandom
        Dim seen As New HashSet(Of Integer)
        For i As Integer = 1 To 1000
            ' The arguments come as (8, 5), yet results span 5 to 8 inclusive. Seeing all four
            ' values in 1000 draws shows that both ends can be reached.
            Dim n As Integer = mr.XORSRandom(8, 5)
            Assert.InRange(n, 5, 8)
            seen.Add(n)
        Next
        Assert.Equal(4, seen.Count)
    End Sub

    <Fact>
    Public Sub ComplexArithmeticGivesZeroForAZeroDivisor()
        Dim a As New Complex(1, 2)
        Dim b As New Complex(3, 4)
        ' (1+2i)(3+4i) = 3+4i+6i−8 = −5+10i.
        Assert.True(a * b = New Complex(-5, 10))
        Assert.True(a + b - b = a)
        Dim q As Complex = a / b
        ' (1+2i)/(3+4i) = (1+2i)(3−4i)/25 = (11+2i)/25, which gives 0.44 and 0.08.
        Assert.Equal(0.44, q.c.x(0), 12)
        Assert.Equal(0.08, q.c.x(1), 12)
        ' Dividing by the zero complex number yields zero rather than NaN or infinity.
        Assert.True(a / New Complex() = New Complex())
        Assert.Equal(5.0, b.Abs)
        Assert.True(a.Conjugation = New Complex(1, -2))
    End Sub

    Private Shared Function I(n As Integer) As MyInteger
        Return New MyInteger With {.data = n}
    End Function

    Private Shared Function Items(q As MyQueue(Of MyInteger)) As Integer()
        Dim r(q.Count - 1) As Integer
        For k As Integer = 0 To q.Count - 1
            ' This reads buf directly, so the order checked is the storage order.
            r(k) = q.buf(k).data
        Next
        Return r
    End Function

    <Fact>
    Public Sub MyQueueAddsInsertsRemovesAndFinds()
        Dim q As New MyQueue(Of MyInteger)
        For Each n As Integer In {1, 2, 2, 3}
            q.XEnqueue(I(n))
        Next
        ' XEnqueue skipped the second 2 because it was already present, leaving {1,2,3}; Enqueue
        ' appends another 2 without that check.
        q.Enqueue(I(2))
        Assert.Equal({1, 2, 3, 2}, Items(q))
        ' IndexOf returns the first match, and -1 when the item is absent.
        Assert.Equal(1, CInt(q.IndexOf(I(2))))
        Assert.Equal(-1, CInt(q.IndexOf(I(9))))

        q.Insert(I(7), 0)
        q.Remove(I(3))
        ' Removing an absent item, or an out-of-range index such as 10, leaves the queue
        ' unchanged. Insert at 0 put 7 first and Remove(I(3)) took out the 3, giving {7,1,2,2}.
        q.Remove(I(9))
        q.Remove(10)
        Assert.Equal({7, 1, 2, 2}, Items(q))
        ' Dequeue returns 2, the last element, leaving {7,1,2}; Remove(0) then drops the item at
        ' index 0.
        Assert.Equal(2, q.Dequeue.data)
        q.Remove(0)
        Assert.Equal({1, 2}, Items(q))

        ' Enqueue stores a copy.
        Dim x As MyInteger = I(5)
        q.Enqueue(x)
        x.data = 6
        Assert.Equal(5, q.Dequeue.data)
    End Sub

    <Fact>
    Public Sub WrappersCompareTheirData()
        Dim a As New MyObject(Of String) With {.data = "a"}
        Dim b As New MyObject(Of String) With {.data = "a"}
        Assert.True(a = b)
        b.data = "b"
        Assert.True(a <> b)
        Assert.Equal(1, a.CompareTo(b))

        Assert.True(I(3) = I(3))
        Assert.False(I(3).Equals(I(4)))
        Dim nan1 As New MyDouble With {.data = Double.NaN}
        Dim nan2 As New MyDouble With {.data = Double.NaN}
        ' Unlike Double's own =, two NaN data values compare as equal here.
        Assert.True(nan1 = nan2)
        Assert.True(New MyString With {.data = "x"} <> New MyString With {.data = "y"})
    End Sub
End Class
