' Squeezes the unbounded real line into (-Range, Range) and back, then applies that squeeze to
' depth so x and y shrink toward zero with distance, giving a projection with no far plane.
' ToLogAxis and FromLogAxis undo each other for |x| < Range. The inverse projection takes depth as
' a separate argument because the forward one discards it.
Namespace Gravity
Public Class Infinity
    Implements IComparable
    Implements ICloneable
    Public Range As Double = 1.0
    Public Base As Double = 2.0
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim m As New Infinity(Range, Base)
        Return m
    End Function
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim cmp As Integer = 0
        Dim lh As Infinity = Me
        Dim rh As Infinity = TryCast(obj, Infinity)
        If rh Is Nothing Then Return &H3
        If Not lh.Range = rh.Range Then cmp = cmp Or &H1
        If Not lh.Base = rh.Base Then cmp = cmp Or &H2
        Return cmp
    End Function
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim i As Integer = Me.CompareTo(obj)
        If i = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overloads Shared Operator =(ByVal lh As Infinity, ByVal rh As Infinity) As Boolean
        Dim i As Integer = lh.CompareTo(rh)
        If i = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator
    Public Overloads Shared Operator <>(ByVal lh As Infinity, ByVal rh As Infinity) As Boolean
        Return Not (lh = rh)
    End Operator
    Public Sub New()
        Range = 1.0
        Base = 2.0
        Range = 1.0
        Base = 2.0
    End Sub
    Public Sub New(ByVal r As Double, ByVal b As Double)
        Range = r
        Base = b
    End Sub
    ''' <summary>
    ''' Inverse of ToLogAxis: 0.5 with Range 1 and Base 2 gives 1/(ln 0.5 / ln 0.5) = 1. Inputs at
    ''' or beyond ±Range and infinite results map to infinity with the sign of x; NaN gives positive
    ''' infinity.
    ''' </summary>
    Public Function FromLogAxis(ByVal x As Double) As Double
        If Double.IsNaN(x) Or Range <= Math.Abs(x) Then
            FromLogAxis = Double.PositiveInfinity
        Else
            FromLogAxis = Range / (Math.Log(Math.Abs(x) / Range) / Math.Log(1.0 / Base))
            If Double.IsNaN(FromLogAxis) Or Double.IsInfinity(FromLogAxis) Then
                FromLogAxis = Double.PositiveInfinity
            End If
        End If
        If x < 0.0 Then
            FromLogAxis = FromLogAxis * -1.0
        End If
    End Function
    ''' <summary>
    ''' Returns sign(x)·Range·(1/Base)^(Range/|x|). With Range 1 and Base 2: x = 1 gives 0.5, x = 2
    ''' gives about 0.707, large x approaches 1, and 0 or NaN give 0.
    ''' </summary>
    Public Function ToLogAxis(ByVal x As Double) As Double
        Dim z As Double = Range / Math.Abs(x)
        If Double.IsNaN(z) Or Double.IsInfinity(z) Then
            ToLogAxis = 0.0
        Else
            ToLogAxis = Range * Math.Pow(1.0 / Base, z)
            If Double.IsNaN(ToLogAxis) Or Double.IsInfinity(ToLogAxis) Then
                ToLogAxis = 0.0
            End If
        End If
        If x < 0.0 Then
            ToLogAxis = ToLogAxis * -1.0
        End If
    End Function
    ''' <summary>
    ''' Scales x and y by (Range - ToLogAxis(depth))/Range, which is 1 at depth 0 and falls toward 0
    ''' as depth grows. With Range 1, Base 2 and depth 1, (2, 4) becomes (1, 2). Element 0 becomes 1
    ''' and depth becomes 0.
    ''' </summary>
    Public Function FrustumInf0(v As Vector) As Vector
        Dim uv As New Vector(4)
        Dim vc As Vector = CType(v.Clone, Vector)
        vc = vc.Homogeneous
        uv.x(0) = 1.0
        uv.x(1) = (Range - ToLogAxis(vc.x(3))) * vc.x(1) / Range
        uv.x(2) = (Range - ToLogAxis(vc.x(3))) * vc.x(2) / Range
        uv.x(3) = 0.0
        Return uv
    End Function
    ''' <summary>
    ''' Divides by the same factor for the given z, restoring x and y; element 3 comes back as
    ''' z/Range.
    ''' </summary>
    Public Function InvFrustumInf0(v As Vector, z As Double) As Vector
        Dim uv As New Vector(4)
        Dim vc As Vector = CType(v.Clone, Vector)
        vc = vc.Homogeneous
        uv.x(0) = 1.0
        uv.x(1) = Range * vc.x(1) / (Range - ToLogAxis(z))
        uv.x(2) = Range * vc.x(2) / (Range - ToLogAxis(z))
        uv.x(3) = z / Range
        Return uv
    End Function
    ''' <summary>
    ''' The scaled forms divide the forward result by Range and multiply the inverse result by it.
    ''' </summary>
    Public Function FrustumInf(v As Vector) As Vector
        Dim u As Vector = FrustumInf0(v) / Range
        Return u
    End Function
    Public Function InvFrustumInf(v As Vector, z As Double) As Vector
        Dim u As Vector = InvFrustumInf0(v, z) * Range
        Return u
    End Function
End Class
End Namespace
