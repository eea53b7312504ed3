' Represents a complex number as a two-element Vector c, with index 0 holding the real part and
' index 1 the imaginary part. Each arithmetic operator builds a fresh Complex for its result and
' leaves both operands as they were. Equality through =, <> and Equals all comes down to CompareTo
' returning 0.
Namespace Gravity
Public Class Complex
    Implements IComparable, ICloneable

    ''' <summary>
    ''' Index 0 is the real part and index 1 the imaginary part, and every member reads only those
    ''' two indices.
    ''' </summary>
    Public c As Vector
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim d As New Complex
        d.c = CType(c.Clone, Vector)
        Return d
    End Function

    ''' <summary>
    ''' The result is a bitmask, not an order. Bit 0 is set when the real parts differ and bit 1
    ''' when the imaginary parts differ, so (1,2) against (1,3) gives 2. Only 0 means equal. Nothing,
    ''' or an object that is not a Complex, gives 3.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim ret As Integer = 0
        Dim lh As Complex = Me
        Dim rh As Complex = TryCast(obj, Complex)
        If rh Is Nothing Then Return &H3
        For i As Integer = 0 To 1
            ' This is an exact Double inequality with no tolerance, so parts that differ only by
            ' rounding count as different.
            If lh.c.x(i) <> rh.c.x(i) Then
                ret = ret Or (1 << i)
            End If
        Next
        Return ret
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ret As Boolean
        Dim tmp As Integer
        ' Nothing, or an object that is not a Complex, gives 3 from CompareTo and therefore False.
        tmp = CompareTo(obj)
        If tmp = 0 Then
            ret = True
        Else
            ret = False
        End If
        Return ret
    End Function
    Public Shared Operator =(ByVal lh As Complex, ByVal rh As Complex) As Boolean
        Dim ret As Boolean
        Dim tmp As Integer
        ' The call is made on lh, so lh must not be Nothing; a Nothing rh gives 3 and therefore
        ' False.
        tmp = lh.CompareTo(rh)
        If tmp = 0 Then
            ret = True
        Else
            ret = False
        End If
        Return ret
    End Operator

    Public Shared Operator <>(ByVal lh As Complex, ByVal rh As Complex) As Boolean
        Return Not (lh = rh)
    End Operator

    Sub New()
        Me.c = New Vector(2)
        For i As Integer = 0 To 1
            Me.c.x(i) = 0
        Next
    End Sub

    Sub New(ByVal x As Double, ByVal y As Double)
        Me.c = New Vector(2)
        Me.c.x(0) = x
        Me.c.x(1) = y
    End Sub


    Public Shared Operator +(ByVal lh As Complex, ByVal rh As Complex) As Complex
        Dim ret As New Complex
        ret.c = lh.c + rh.c
        Return ret
    End Operator
    Public Shared Operator -(ByVal lh As Complex, ByVal rh As Complex) As Complex
        Dim ret As New Complex
        ret.c = lh.c - rh.c
        Return ret
    End Operator
    Public Shared Operator *(ByVal lh As Complex, ByVal rh As Complex) As Complex
        Dim ret As New Complex
        ' Uses (a+bi)(c+di) = (ac-bd) + (ad+bc)i, so (1+2i)(3+4i) gives -5+10i.
        ret.c.x(0) = lh.c.x(0) * rh.c.x(0) - lh.c.x(1) * rh.c.x(1)
        ret.c.x(1) = lh.c.x(0) * rh.c.x(1) + lh.c.x(1) * rh.c.x(0)
        Return ret
    End Operator
    Public Shared Operator /(ByVal lh As Complex, ByVal rh As Complex) As Complex
        Dim ret As New Complex
        ' A divisor whose two parts are both zero yields ret.c.ZeroVec instead of an infinite or
        ' NaN result.
        If rh.c.x(0) = 0 And rh.c.x(1) = 0 Then
            ret.c = ret.c.ZeroVec
        Else
            ' Multiplies by the conjugate and divides by |rh|². For (1+2i)/(3+4i), div is 25, the
            ' real part is (3+8)/25 = 0.44 and the imaginary part is (6-4)/25 = 0.08.
            Dim div As Double = (rh.c.x(0) * rh.c.x(0) + rh.c.x(1) * rh.c.x(1))
            ret.c.x(0) = (lh.c.x(0) * rh.c.x(0) + lh.c.x(1) * rh.c.x(1)) / div
            ret.c.x(1) = (lh.c.x(1) * rh.c.x(0) - lh.c.x(0) * rh.c.x(1)) / div
        End If
        Return ret
    End Operator
    Public Function SquareAbs() As Double
        Dim ret As Double = Nothing
        ret = c.x(0) * c.x(0) + c.x(1) * c.x(1)
        Return ret
    End Function
    Public Function Abs() As Double
        Dim ret As Double = Nothing
        ' For (3,4), SquareAbs gives 25 and Abs gives 5.
        ret = Math.Sqrt(SquareAbs)
        Return ret
    End Function
    Public Function Conjugation() As Complex
        ' Returns a new instance with the imaginary part negated and leaves Me unchanged.
        Dim cj As New Complex
        cj.c.x(0) = c.x(0)
        cj.c.x(1) = c.x(1) * -1
        Return cj
    End Function
End Class
End Namespace
