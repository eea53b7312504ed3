' Implements quaternions as a four-slot Vector with the scalar in slot 0 and x, y, z in slots 1 to
' 3, with arithmetic operators, conjugate, inverse and dot product. RotAxis builds a rotation
' quaternion from an axis and an angle. Rot turns a quaternion into a 4x4 matrix that keeps row
' and column 0 as identity and fills indices 1 to 3. Lerp, Slerp and Slerp2 interpolate between
' two quaternions. Division by zero yields the zero quaternion, and Inverse and Lerp inherit that.
Option Explicit On
Option Strict On
Imports System.Math

Namespace Gravity
#Region "四元数クラス関連"

Public Class Quaternion
    Implements IComparable, ICloneable

    Public q As New Vector(4)

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim r As New Quaternion
        r.q = CType(q.Clone, Vector)
        Return r
    End Function

#Region "比較演算子"

    ''' <summary>
    ''' Bit i is set when component i differs, so differing x and z give &amp;H2 Or &amp;H8 =
    ''' &amp;HA; a non-Quaternion gives &amp;HF, all four bits.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim f As Integer = 0

        '同じデータかのチェック
        Dim v1 As Quaternion = Me
        Dim v2 As Quaternion = TryCast(obj, Quaternion)
        If v2 Is Nothing Then Return &HF

        For i As Integer = 0 To 3

            If Not v1.q.x(i) = v2.q.x(i) Then
                f = f Or (&H1 << i)
            End If
        Next

        Return f
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim f As Integer = CompareTo(obj)
        If f = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' lh.CompareTo is called directly, so lh must not be Nothing.
    ''' </summary>
    Public Shared Operator =(ByVal lh As Quaternion, ByVal rh As Quaternion) As Boolean
        Dim f As Integer = lh.CompareTo(rh)
        If f = 0 Then
            Return True
        Else
            Return False
        End If

    End Operator

    Public Shared Operator <>(ByVal lh As Quaternion, ByVal rh As Quaternion) As Boolean

        Return Not (lh = rh)
    End Operator

#End Region

#Region "コンストラクタ"
    'コンストラクタ
    Public Sub New()
        For i As Integer = 0 To 3
            q.x(i) = 0
        Next
    End Sub

    Public Sub New(ByVal w As Double, ByVal x As Double, ByVal y As Double, ByVal z As Double)
        q.x(0) = w
        q.x(1) = x
        q.x(2) = y
        q.x(3) = z
    End Sub

    ''' <summary>
    ''' Reads the vector's slots 0 to 2 as x, y and z, whereas RotAxis reads slots 1 to 3 of its
    ''' axis.
    ''' </summary>
    Public Sub New(ByVal s As Double, ByVal v As Vector)
        q.x(0) = s
        q.x(1) = v.x(0)
        q.x(2) = v.x(1)
        q.x(3) = v.x(2)
    End Sub

#End Region

#Region "演算子"
    Public Shared Operator *(ByVal lh As Quaternion, ByVal rh As Double) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion

        For i = 0 To 3
            r.q.x(i) = lh.q.x(i) * rh
        Next
        Return r
    End Operator

    Public Shared Operator /(ByVal lh As Quaternion, ByVal rh As Double) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion

        ' A zero divisor returns the zero quaternion built above instead of infinities or NaN.
        If rh = 0 Then Return r

        For i = 0 To 3
            r.q.x(i) = lh.q.x(i) / rh
        Next
        Return r
    End Operator

    Public Shared Operator +(ByVal lh As Quaternion, ByVal rh As Quaternion) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion

        For i = 0 To 3
            r.q.x(i) = lh.q.x(i) + rh.q.x(i)
        Next
        Return r
    End Operator

    Public Shared Operator -(ByVal lh As Quaternion, ByVal rh As Quaternion) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion

        For i = 0 To 3
            r.q.x(i) = lh.q.x(i) - rh.q.x(i)
        Next
        Return r
    End Operator

    ''' <summary>
    ''' Hamilton product, which is not commutative: with i = (0,1,0,0) and j = (0,0,1,0), i * j =
    ''' (0,0,0,1) while j * i = (0,0,0,-1).
    ''' </summary>
    Public Shared Operator *(ByVal lh As Quaternion, ByVal rh As Quaternion) As Quaternion
        Dim r As New Quaternion
        r.q.x(0) = lh.q.x(0) * rh.q.x(0) - lh.q.x(1) * rh.q.x(1) - lh.q.x(2) * rh.q.x(2) - lh.q.x(3) * rh.q.x(3)
        r.q.x(1) = lh.q.x(0) * rh.q.x(1) + lh.q.x(1) * rh.q.x(0) + lh.q.x(2) * rh.q.x(3) - lh.q.x(3) * rh.q.x(2)
        r.q.x(2) = lh.q.x(0) * rh.q.x(2) - lh.q.x(1) * rh.q.x(3) + lh.q.x(2) * rh.q.x(0) + lh.q.x(3) * rh.q.x(1)
        r.q.x(3) = lh.q.x(0) * rh.q.x(3) + lh.q.x(1) * rh.q.x(2) - lh.q.x(2) * rh.q.x(1) + lh.q.x(3) * rh.q.x(0)
        Return r
    End Operator

    ''' <summary>
    ''' Squared length, the sum of the four squared components; Abs takes its root and Inverse
    ''' divides by it.
    ''' </summary>
    Public Function SquareAbs() As Double
        Dim i As Integer = 0
        Dim r As Double = 0.0#
        Dim v As New Quaternion

        v = CType(Clone(), Quaternion)

        For i = 0 To 3
            r = r + v.q.x(i) * v.q.x(i)
        Next
        Return r
    End Function

    Public Function Abs() As Double
        Dim r As Double = 0.0#
        r = Sqrt(SquareAbs)
        Return r
    End Function

#End Region

#Region "クォータニオン機能"

    '共役な数
    Public Function Conjugation() As Quaternion
        Return New Quaternion(q.x(0), -q.x(1), -q.x(2), -q.x(3))
    End Function

    '逆数
    Public Function Inverse() As Quaternion
        ' Conjugate over squared length; for a unit quaternion this equals the conjugate, and the
        ' zero quaternion gives zero through the / operator.
        Dim r As New Quaternion
        r = Conjugation() / SquareAbs()
        Return r
    End Function

    '内積
    Public Function Dot(ByVal rh As Quaternion) As Double
        Dim r As Double = 0
        For i As Integer = 0 To 3
            r = r + q.x(i) * rh.q.x(i)
        Next
        Return r
    End Function

    '与えられた軸によって回転するクォータニオンを作成
    Public Function RotAxis(ByVal Axis As Vector, ByVal theta As Double) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion

        ' Any axis not four slots long yields the zero quaternion; Me is never read. The axis is
        ' normalised after Homogeneous and slots 1 to 3 are used, giving w = cos(θ/2) and vector
        ' part axis·sin(θ/2); θ = π with only slot 3 set gives (0, 0, 0, 1).
        If Not Axis.x.Length = 4 Then Return r

        Dim rv As Vector = Axis.Homogeneous.NormalVec

        r.q.x(i) = Cos(theta / 2)
        For i = 1 To 3
            r.q.x(i) = rv.x(i) * Sin(theta / 2)
        Next

        Return r

    End Function

    '回転のクォータニオンに対する回転行列の作成
    Public Function Rot() As Matrix

        ' Standard rotation matrix of a quaternion, placed in indices 1 to 3; it is a pure
        ' rotation only for a quaternion of length 1. Example: w = z = √½ (a half-turn quaternion
        ' angle of π/2) gives m.x(1).x(2) = -1, m.x(2).x(1) = 1 and m.x(1).x(1) = 0.
        Dim m As New Matrix(4)
        Dim r As New Quaternion

        r = CType(Clone(), Quaternion)

        m.x(0).x(0) = 1
        m.x(0).x(1) = 0
        m.x(0).x(2) = 0
        m.x(0).x(3) = 0

        m.x(1).x(0) = 0
        m.x(1).x(1) = 1 - 2 * r.q.x(2) * r.q.x(2) - 2 * r.q.x(3) * r.q.x(3)
        m.x(1).x(2) = 2 * r.q.x(1) * r.q.x(2) - 2 * r.q.x(0) * r.q.x(3)
        m.x(1).x(3) = 2 * r.q.x(1) * r.q.x(3) + 2 * r.q.x(0) * r.q.x(2)

        m.x(2).x(0) = 0
        m.x(2).x(1) = 2 * r.q.x(2) * r.q.x(1) + 2 * r.q.x(0) * r.q.x(3)
        m.x(2).x(2) = 1 - 2 * r.q.x(1) * r.q.x(1) - 2 * r.q.x(3) * r.q.x(3)
        m.x(2).x(3) = 2 * r.q.x(2) * r.q.x(3) - 2 * r.q.x(0) * r.q.x(1)

        m.x(3).x(0) = 0
        m.x(3).x(1) = 2 * r.q.x(3) * r.q.x(1) - 2 * r.q.x(0) * r.q.x(2)
        m.x(3).x(2) = 2 * r.q.x(3) * r.q.x(2) + 2 * r.q.x(0) * r.q.x(1)
        m.x(3).x(3) = 1 - 2 * r.q.x(1) * r.q.x(1) - 2 * r.q.x(2) * r.q.x(2)

        Return m
    End Function

#End Region

#Region "補間"

    '線形補間：LERP
    Public Function Lerp(ByVal q As Quaternion, ByVal t As Double) As Quaternion
        Dim i As Integer = 0
        Dim r As New Quaternion
        For i = 0 To 3
            ' Inside the interpolators q is the parameter and Me.q the field. The blend is then
            ' normalised: halfway from (1,0,0,0) to (0,0,0,1) is (0.5,0,0,0.5), divided by 0.7071
            ' to give (0.7071,0,0,0.7071). A zero blend stays zero through the / operator.
            r.q.x(i) = ((1.0# - t) * Me.q.x(i)) + (t * q.q.x(i))
        Next
        Return r / r.Abs
    End Function

    '球面線型補間：Slerp
    Public Function Slerp(ByVal q As Quaternion, ByVal t As Double) As Quaternion
        Dim r As New Quaternion
        ' SINOMEGA holds 1 - cos², the squared sine, and serves only in the zero test; the weights
        ' divide by Sin(OMEGA) itself.
        Dim COSOMEGA As Double = Dot(q)
        Dim OMEGA As Double = Acos(COSOMEGA)
        Dim SINOMEGA As Double = 1.0# - COSOMEGA * COSOMEGA

        Dim a As Double, b As Double, ks As Double = 1.0#

        If SINOMEGA = 0.0# Then
            r = CType(Clone(), Quaternion)
            Return r
        Else
            If COSOMEGA < 0.0# Then
                '角度が鈍角の場合
                '鈍角の判定
                'Acosは0≦θ≦πしか返さないので符号を逆にする
                '過剰回転の判定：単位クォータニオンが正規化されていない場合も考慮しPI/2を判定する
                If PI / 2 < OMEGA Then ks = -1.0#
                ' Negating the cosine measures the angle to -q: Acos(-dot) = π - OMEGA, so a dot
                ' of -0.5 turns 2π/3 into π/3 before the weights are formed.
                COSOMEGA = COSOMEGA * -1.0#
                OMEGA = Acos(COSOMEGA)

                a = Sin(OMEGA * (1.0# - t)) / Sin(OMEGA)
                b = Sin(OMEGA * t) / Sin(OMEGA)
            Else
                ' Example: (1,0,0,0) to (0,0,0,1) at t = 0.5 has dot 0 and OMEGA = π/2, so a = b =
                ' sin(π/4) ≈ 0.7071.
                a = Sin(OMEGA * (1.0# - t)) / Sin(OMEGA)
                b = Sin(OMEGA * t) / Sin(OMEGA)
            End If
        End If

        ' ks turns only the target, to -q, the same rotation on the shorter arc.
        r.q.x(0) = Me.q.x(0) * a + q.q.x(0) * b * ks
        r.q.x(1) = Me.q.x(1) * a + q.q.x(1) * b * ks
        r.q.x(2) = Me.q.x(2) * a + q.q.x(2) * b * ks
        r.q.x(3) = Me.q.x(3) * a + q.q.x(3) * b * ks

        Return r

    End Function

    '球面線型補間２：Slerp2
    Public Function Slerp2(ByVal q As Quaternion, ByVal t As Double) As Quaternion
        ' Unlike Slerp, q is never negated, so a negative dot product is interpolated through
        ' Acos(dot), above π/2, rather than its supplement.
        Dim COSOMEGA As Double = Dot(q)
        Dim SINOMEGA As Double = Sqrt(1.0# - COSOMEGA * COSOMEGA)
        Dim OMEGA As Double = Acos(COSOMEGA)

        Dim r As New Quaternion

        ' Equal inputs give a copy of Me, also when rounding takes the dot product past 1 and
        ' SINOMEGA is NaN.
        If Not SINOMEGA > 0.0# Then
            Return CType(Clone(), Quaternion)
        End If

        ' The weights are sin((1 - t)Ω) / sin Ω and sin(tΩ) / sin Ω.
        r = (Me * (Sin(OMEGA * (1.0# - t)) / SINOMEGA)) + (q * (Sin(OMEGA * t) / SINOMEGA))

        Return r
    End Function

    ''' <summary>
    ''' Dividing by len = √(2(1 - w)) gives unit length for a unit quaternion, since |v|² = ((1 -
    ''' w)² + 1 - w²) / (2(1 - w)) = 1. Example: w = 0, x = 1 gives (0.7071, 0.7071, 0, 0). w must
    ''' be below 1, because len is 0 at w = 1.
    ''' </summary>
    Public Function Sphere4D() As Vector
        Dim v As New Vector(4, True)
        Dim len As Double = Sqrt(2 * (1 - q.x(0)))

        v.x(0) = (1 - q.x(0)) / len

        For i As Integer = 1 To 3
            v.x(i) = q.x(i) / len
        Next
        Return v
    End Function
#End Region

End Class

#End Region
End Namespace
