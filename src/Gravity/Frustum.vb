' Six bounds of a perspective view volume, near and far distances plus left, right, bottom and top
' edges, and the projection they define. ab and InvFrustum each build the same 4×4 matrix from the
' current fields and then apply it or its inverse to a vector, so changing a field affects the
' next call. CompareTo produces a per-field difference mask, which Equals and the equality
' operators reduce to true or false.
Namespace Gravity
Public Class Frustum
    Implements IComparable
    Implements ICloneable
    'クリッピング座標の各要素の値の限界
    Public n As Double  '視点とスクリーンの距離
    Public f As Double  '視点とクリッピング面の距離
    Public l As Double  '左端
    Public r As Double  '右端
    Public b As Double  '下端
    Public t As Double  '上端
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim m As New Frustum
        m.n = n
        m.f = f
        m.l = l
        m.r = r
        m.b = b
        m.t = t
        Return m
    End Function
    ''' <summary>
    ''' Returns a bit mask of the fields that differ (n &amp;H1 through t &amp;H20), not an
    ''' ordering. For example, n and t differing gives &amp;H21 = 33, and the result is never
    ''' negative. Fields compare exactly, so a NaN field never matches. Nothing raises
    ''' NullReferenceException: Nothing, or an object of another type, differs in every field.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim cmp As Integer = 0
        Dim lh As Frustum = Me
        Dim rh As Frustum = TryCast(obj, Frustum)
        If rh Is Nothing Then Return &H3F
        If Not lh.n = rh.n Then cmp = cmp Or &H1
        If Not lh.f = rh.f Then cmp = cmp Or &H2
        If Not lh.l = rh.l Then cmp = cmp Or &H4
        If Not lh.r = rh.r Then cmp = cmp Or &H8
        If Not lh.b = rh.b Then cmp = cmp Or &H10
        If Not lh.t = rh.t Then cmp = cmp Or &H20
        Return cmp
    End Function
    ''' <summary>
    ''' True exactly when CompareTo finds no differing field, so Nothing or a non-Frustum is never
    ''' equal.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim i As Integer = Me.CompareTo(obj)
        If i = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' lh must not be Nothing, since CompareTo is called on it; rh may be Nothing and then compares
    ''' unequal.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal lh As Frustum, ByVal rh As Frustum) As Boolean
        Dim i As Integer = lh.CompareTo(rh)
        If i = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator
    Public Overloads Shared Operator <>(ByVal lh As Frustum, ByVal rh As Frustum) As Boolean
        Return Not (lh = rh)
    End Operator
    ''' <summary>
    ''' Defaults give a symmetric volume from 1 to 10 deep and 10 units wide and tall.
    ''' </summary>
    Public Sub New()
        n = 1.0
        f = 10.0
        l = -5.0
        r = 5.0
        b = -5.0
        t = 5.0
    End Sub
    Public Sub New(ByVal pn As Double, ByVal pf As Double, ByVal pl As Double, ByVal pr As Double, ByVal pb As Double, ByVal pt As Double)
        n = pn
        f = pf
        l = pl
        r = pr
        b = pb
        t = pt
    End Sub
    ''' <summary>
    ''' The entries match the OpenGL frustum matrix, with the homogeneous w in element 0 and depth
    ''' in element 3. With the defaults, x and y scale by 2·1/10 = 0.2, and the depth terms are
    ''' -(10+1)/9 ≈ -1.22 and -2·1·10/9 ≈ -2.22. r = l, t = b or f = n divide by zero.
    ''' </summary>
    Public Function ab(ByVal v As Vector) As Vector
        Dim p As New Matrix(4)
        p.x(0).x(0) = 0.0
        p.x(0).x(1) = 0.0
        p.x(0).x(2) = 0.0
        p.x(0).x(3) = -1.0
        p.x(1).x(0) = 0.0
        p.x(1).x(1) = 2.0 * n / (r - l)
        p.x(1).x(2) = 0.0
        p.x(1).x(3) = (r + l) / (r - l)
        p.x(2).x(0) = 0.0
        p.x(2).x(1) = 0.0
        p.x(2).x(2) = 2.0 * n / (t - b)
        p.x(2).x(3) = (t + b) / (t - b)
        p.x(3).x(0) = -(2.0 * n * f) / (f - n)
        p.x(3).x(1) = 0.0
        p.x(3).x(2) = 0.0
        p.x(3).x(3) = -(f + n) / (f - n)
        ab = p * v
    End Function
    ''' <summary>
    ''' Rebuilds the same matrix as ab and inverts it, so the two builders must be edited together
    ''' to stay inverses; d is not read afterwards.
    ''' </summary>
    Public Function InvFrustum(v As Vector) As Vector
        Dim p As New Matrix(4)
        p.x(0).x(0) = 0.0
        p.x(0).x(1) = 0.0
        p.x(0).x(2) = 0.0
        p.x(0).x(3) = -1.0
        p.x(1).x(0) = 0.0
        p.x(1).x(1) = 2.0 * n / (r - l)
        p.x(1).x(2) = 0.0
        p.x(1).x(3) = (r + l) / (r - l)
        p.x(2).x(0) = 0.0
        p.x(2).x(1) = 0.0
        p.x(2).x(2) = 2.0 * n / (t - b)
        p.x(2).x(3) = (t + b) / (t - b)
        p.x(3).x(0) = -(2.0 * n * f) / (f - n)
        p.x(3).x(1) = 0.0
        p.x(3).x(2) = 0.0
        p.x(3).x(3) = -(f + n) / (f - n)
        Dim d As Double
        p = p.InverseMat(d)
        InvFrustum = p * v
    End Function
End Class
End Namespace
