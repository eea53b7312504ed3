Namespace Gravity
''' <summary>
''' Square matrix of n plain row Vectors in x. M * v is the column product with no division, so a
''' homogeneous matrix keeps its translation in column 0 and its weight in x(0).x(0).
''' </summary>
Public Class Matrix
    Implements IComparable, ICloneable

    Public x() As Vector

    ''' <summary>
    ''' The n by n zero matrix.
    ''' </summary>
    Public Sub New(ByVal n As Integer)
        ReDim x(n - 1)
        For i As Integer = 0 To n - 1
            x(i) = New Vector(n)
        Next
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim r As New Matrix(x.Length)
        For i As Integer = 0 To x.Length - 1
            r.x(i) = CType(x(i).Clone, Vector)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Bit i is set when row i differs, compared exactly; 0 means equal. Nothing, or an object
    ''' of another type, gives -1, every bit.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim m As Matrix = TryCast(obj, Matrix)
        Dim f As Integer = 0
        If m Is Nothing Then Return -1
        For i As Integer = 0 To x.Length - 1
            If x(i) <> m.x(i) Then f = f Or (1 << i)
        Next
        Return f
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return CompareTo(obj) = 0
    End Function

    Public Shared Operator *(ByVal lh As Matrix, ByVal rh As Matrix) As Matrix
        Dim r As New Matrix(lh.x.Length)
        Dim t As Matrix = rh.TransposedMat
        For i As Integer = 0 To lh.x.Length - 1
            For j As Integer = 0 To lh.x.Length - 1
                r.x(i).x(j) = lh.x(i).Dot(t.x(j))
            Next
        Next
        Return r
    End Operator

    ''' <summary>
    ''' Component i is the sum over j of x(i).x(j) * v.x(j), every index included; the result keeps
    ''' v's bHomo.
    ''' </summary>
    Public Shared Operator *(ByVal lh As Matrix, ByVal rh As Vector) As Vector
        Dim r As Vector = CType(rh.Clone, Vector)
        For i As Integer = 0 To lh.x.Length - 1
            r.x(i) = lh.x(i).Dot(rh)
        Next
        Return r
    End Operator

    Public Function UnitMat() As Matrix
        Dim r As New Matrix(x.Length)
        For i As Integer = 0 To x.Length - 1
            r.x(i).x(i) = 1
        Next
        Return r
    End Function

    Public Function TransposedMat() As Matrix
        Dim r As New Matrix(x.Length)
        For i As Integer = 0 To x.Length - 1
            For j As Integer = 0 To x.Length - 1
                r.x(i).x(j) = x(j).x(i)
            Next
        Next
        Return r
    End Function

    ''' <summary>
    ''' Gauss-Jordan elimination with partial pivoting. det is set to the determinant; a singular
    ''' matrix gives det = 0 and the zero matrix.
    ''' </summary>
    Public Function InverseMat(ByRef det As Double) As Matrix
        Dim n As Integer = x.Length
        Dim a As Matrix = CType(Clone(), Matrix)
        Dim r As Matrix = UnitMat()
        det = 1
        For c As Integer = 0 To n - 1
            Dim p As Integer = c
            For i As Integer = c + 1 To n - 1
                If Math.Abs(a.x(i).x(c)) > Math.Abs(a.x(p).x(c)) Then p = i
            Next
            If a.x(p).x(c) = 0 Then
                det = 0
                Return New Matrix(n)
            End If
            If p <> c Then
                Dim t As Vector = a.x(p)
                a.x(p) = a.x(c)
                a.x(c) = t
                t = r.x(p)
                r.x(p) = r.x(c)
                r.x(c) = t
                det = -det
            End If
            Dim d As Double = a.x(c).x(c)
            det *= d
            a.x(c) = a.x(c) / d
            r.x(c) = r.x(c) / d
            For i As Integer = 0 To n - 1
                If i <> c Then
                    Dim f As Double = a.x(i).x(c)
                    a.x(i) = a.x(i) - a.x(c) * f
                    r.x(i) = r.x(i) - r.x(c) * f
                End If
            Next
        Next
        Return r
    End Function

    ''' <summary>
    ''' Column 0, the translation with its weight, as a homogeneous vector.
    ''' </summary>
    Public Function Pos() As Vector
        Dim v As New Vector(x.Length, True)
        For i As Integer = 0 To x.Length - 1
            v.x(i) = x(i).x(0)
        Next
        Return v
    End Function

    ''' <summary>
    ''' Every entry divided by x(0).x(0), then row 0 set to (1, 0, ..., 0).
    ''' </summary>
    Public Function Homogeneous() As Matrix
        Dim r As New Matrix(x.Length)
        For i As Integer = 1 To x.Length - 1
            r.x(i) = x(i) / x(0).x(0)
        Next
        r.x(0).x(0) = 1
        Return r
    End Function

    ''' <summary>
    ''' Identity in row and column 0 and a right-handed rotation by theta about axis in 1 to 3,
    ''' whatever Me holds; equal to Quaternion.RotAxis(axis, theta).Rot.
    ''' </summary>
    Public Function RotAxisMat(ByVal axis As Vector, ByVal theta As Double) As Matrix
        Dim a As Vector = axis.Homogeneous
        Dim r As Matrix = UnitMat()
        For j As Integer = 1 To 3
            Dim c As Vector = a.UnitVec(j).RotAxis(a, theta)
            For i As Integer = 1 To 3
                r.x(i).x(j) = c.x(i)
            Next
        Next
        Return r
    End Function

End Class
End Namespace
