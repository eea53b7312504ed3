Namespace Gravity
''' <summary>
''' Components in x. A homogeneous vector (bHomo) keeps its weight in x(0), and every vector
''' operation on it works on x(1) onward and leaves x(0) as it is. A plain vector uses every index.
''' </summary>
Public Class Vector
    Implements IComparable, ICloneable

    Public x() As Double
    Public bHomo As Boolean = False

    ''' <summary>
    ''' n zeros, plain.
    ''' </summary>
    Public Sub New(ByVal n As Integer)
        ReDim x(n - 1)
    End Sub

    ''' <summary>
    ''' A homogeneous vector starts as (1, 0, ..., 0).
    ''' </summary>
    Public Sub New(ByVal n As Integer, ByVal homo As Boolean)
        ReDim x(n - 1)
        bHomo = homo
        If homo Then x(0) = 1
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim r As New Vector(x.Length, bHomo)
        For i As Integer = 0 To x.Length - 1
            r.x(i) = x(i)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Index of the first component of the vector part.
    ''' </summary>
    Private Function First() As Integer
        If bHomo Then Return 1
        Return 0
    End Function

#Region "比較演算子"
    ''' <summary>
    ''' Bit i is set when component i differs, compared exactly; 0 means equal. Nothing, or
    ''' an object of another type, gives -1, every bit.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim v As Vector = TryCast(obj, Vector)
        Dim f As Integer = 0
        If v Is Nothing Then Return -1
        For i As Integer = 0 To x.Length - 1
            If x(i) <> v.x(i) Then f = f Or (1 << i)
        Next
        Return f
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return CompareTo(obj) = 0
    End Function

    Public Shared Operator =(ByVal lh As Vector, ByVal rh As Vector) As Boolean
        Return lh.CompareTo(rh) = 0
    End Operator

    Public Shared Operator <>(ByVal lh As Vector, ByVal rh As Vector) As Boolean
        Return Not (lh = rh)
    End Operator
#End Region

#Region "演算子"
    Public Shared Operator +(ByVal lh As Vector, ByVal rh As Vector) As Vector
        Dim r As Vector = CType(lh.Clone, Vector)
        For i As Integer = lh.First To lh.x.Length - 1
            r.x(i) += rh.x(i)
        Next
        Return r
    End Operator

    Public Shared Operator -(ByVal lh As Vector, ByVal rh As Vector) As Vector
        Dim r As Vector = CType(lh.Clone, Vector)
        For i As Integer = lh.First To lh.x.Length - 1
            r.x(i) -= rh.x(i)
        Next
        Return r
    End Operator

    Public Shared Operator *(ByVal lh As Vector, ByVal rh As Double) As Vector
        Dim r As Vector = CType(lh.Clone, Vector)
        For i As Integer = lh.First To lh.x.Length - 1
            r.x(i) *= rh
        Next
        Return r
    End Operator

    ''' <summary>
    ''' Division by zero gives ZeroVec, as in Quaternion and LnQuaternion.
    ''' </summary>
    Public Shared Operator /(ByVal lh As Vector, ByVal rh As Double) As Vector
        If rh = 0 Then Return lh.ZeroVec
        Dim r As Vector = CType(lh.Clone, Vector)
        For i As Integer = lh.First To lh.x.Length - 1
            r.x(i) /= rh
        Next
        Return r
    End Operator
#End Region

#Region "ベクトル機能"
    Public Function Dot(ByVal v As Vector) As Double
        Dim r As Double = 0
        For i As Integer = First() To x.Length - 1
            r += x(i) * v.x(i)
        Next
        Return r
    End Function

    Public Function Abs() As Double
        Return Math.Sqrt(Dot(Me))
    End Function

    ''' <summary>
    ''' Right-handed cross product of the three components of the vector part.
    ''' </summary>
    Public Function Cross(ByVal v As Vector) As Vector
        Dim r As Vector = CType(Clone(), Vector)
        Dim o As Integer = First()
        For i As Integer = 0 To 2
            r.x(o + i) = x(o + (i + 1) Mod 3) * v.x(o + (i + 2) Mod 3) - x(o + (i + 2) Mod 3) * v.x(o + (i + 1) Mod 3)
        Next
        Return r
    End Function

    Public Function NormalVec() As Vector
        Return Me / Abs()
    End Function

    ''' <summary>
    ''' Angle to v in radians; NaN when either vector is zero.
    ''' </summary>
    Public Function Theta(ByVal v As Vector) As Double
        Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, Dot(v) / (Abs() * v.Abs()))))
    End Function

    ''' <summary>
    ''' Zero of the same length and kind; a homogeneous one is the origin (1, 0, ..., 0).
    ''' </summary>
    Public Function ZeroVec() As Vector
        Return New Vector(x.Length, bHomo)
    End Function

    Public Function UnitVec(ByVal i As Integer) As Vector
        Dim r As Vector = ZeroVec()
        r.x(i) = 1
        Return r
    End Function

    ''' <summary>
    ''' Every component divided by x(0), as a homogeneous vector. A zero weight gives the origin.
    ''' </summary>
    Public Function Homogeneous() As Vector
        Dim r As New Vector(x.Length, True)
        If x(0) = 0 Then Return r
        For i As Integer = 0 To x.Length - 1
            r.x(i) = x(i) / x(0)
        Next
        Return r
    End Function

    ''' <summary>
    ''' A homogeneous vector becomes the plain x(1..n-1) / x(0); a plain one is copied.
    ''' </summary>
    Public Function ToNormal() As Vector
        If Not bHomo Then Return CType(Clone(), Vector)
        Dim r As New Vector(x.Length - 1)
        For i As Integer = 1 To x.Length - 1
            r.x(i - 1) = x(i) / x(0)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Right-handed rotation by theta about the normalised axis (Rodrigues). A zero axis leaves
    ''' the vector unchanged.
    ''' </summary>
    Public Function RotAxis(ByVal axis As Vector, ByVal theta As Double) As Vector
        If axis.Abs = 0 Then Return CType(Clone(), Vector)
        Dim k As Vector = axis.NormalVec
        Return Me * Math.Cos(theta) + k.Cross(Me) * Math.Sin(theta) + k * (k.Dot(Me) * (1 - Math.Cos(theta)))
    End Function

    ''' <summary>
    ''' The same rotation as RotAxis, computed as q v q⁻¹ with Quaternion.RotAxis.
    ''' </summary>
    Public Function RotAxisQuat(ByVal axis As Vector, ByVal theta As Double) As Vector
        Dim q As Quaternion = New Quaternion().RotAxis(axis, theta)
        Dim o As Integer = First()
        Dim p As Quaternion = q * New Quaternion(0, x(o), x(o + 1), x(o + 2)) * q.Inverse
        Dim r As Vector = CType(Clone(), Vector)
        For i As Integer = 0 To 2
            r.x(o + i) = p.q.x(i + 1)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Projection onto v: v (Me·v) / (v·v); a zero v gives the zero vector.
    ''' </summary>
    Public Function ProjectAxis(ByVal v As Vector) As Vector
        Return v * Dot(v) / v.Dot(v)
    End Function
#End Region

End Class
End Namespace
