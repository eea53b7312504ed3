' Models one light with three contributions: an ambient colour, a point source placed by Mat and
' attenuated by distance through kd, and a directional source dx. GetColor uses them to shade a
' surface colour. It moves the light position into the caller's space and measures the angle
' between the surface normal and the light vector. It then weights the point term by attenuation
' and adds the ambient, point and directional terms per channel, clamping each channel at 255.
' Clone copies px (when set), kd, dx and Mat through their own Clone calls.
Option Explicit On
Option Strict On
Imports System.Math

Namespace Gravity
Public Class Light
    Implements ICloneable

    'フィールド宣言
    Public acol As Color = Color.White

    Public px As Local
    Public pcol As Color = Color.White
    ''' <summary>
    ''' Constant, linear and quadratic coefficients of the point-light attenuation 1 / (kd(0) +
    ''' kd(1)·d + kd(2)·d²), read through GetAttenuation.
    ''' </summary>
    Public kd(0 To 2) As Double

    Public dx As New Vector(4, True)
    Public dcol As Color = Color.White

    ''' <summary>
    ''' While False, GetColor hands back the surface colour untouched.
    ''' </summary>
    Public enable As Boolean = False

    Public Mat As New Matrix(4)

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim r As New Light
        r.acol = acol
        If px IsNot Nothing Then r.px = CType(px.Clone, Local)
        r.pcol = pcol
        r.kd = CType(kd.Clone, Double())
        r.dx = CType(dx.Clone, Vector)
        r.dcol = dcol
        r.enable = enable
        r.Mat = CType(Mat.Clone, Matrix)
        Return r
    End Function

#Region "constructor"

    ''' <summary>
    ''' Sets dx to a vector whose only non-zero component is index 0, and Mat to the unit matrix.
    ''' </summary>
    Public Sub New()
        dx = dx.ZeroVec
        dx.x(0) = 1
        Mat = Mat.UnitMat
    End Sub

    Public Sub New(ByVal pac As Color, ByVal ppc As Color, ByVal ppx As Local, ByVal k() As Double, ByVal pdc As Color, ByVal pdx As Vector, ByVal pb As Boolean)
        ' With fewer than three coefficients it returns before storing any argument. The
        ' parameterless constructor's body does not run here, so dx and Mat keep their field
        ' initializers rather than the values that constructor sets.
        If k.Length < 3 Then Exit Sub
        acol = pac
        pcol = ppc

        px = CType(ppx.Clone, Local)

        For i As Integer = 0 To 2
            kd(i) = k(i)
        Next

        dcol = pdc
        dx = CType(pdx.Clone, Vector)

        enable = pb
        ' The placement matrix comes from the cloned px, and GetColor reads the light position
        ' from it through Mat.Pos.
        Mat = px.Mat
    End Sub

#End Region

#Region "function"
    Public Function GetAttenuation(ByVal a As Integer) As Double
        If 0 <= a And a < 3 Then
            Return kd(a)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns tcol unchanged when the light is disabled or n.x(0) is zero. Otherwise p and n are
    ''' the lit point and its normal, m moves the light into p's space, and bbb together with mtr.bl
    ''' choose the direction of the light vector.
    ''' </summary>
    Public Function GetColor(ByVal tcol As Color, ByVal n As Vector, ByVal p As Vector, ByVal mtr As Material, ByVal m As Matrix, ByVal bbb As Boolean) As Color
        'カメラから照射する場合、照射点から視点へのベクトルを出す
        'オブジェ座標からカメラ座標へ
        If enable = False Or n.x(0) = 0.0# Then Return tcol


        Dim tmp As Vector = Mat.Pos

        ' vps is p - tmp exactly when bbb and mtr.bl differ, and tmp - p when they match;
        ' Polygon's constructors invert mtr.bl, which changes this choice.
        Dim vps As Vector

        tmp = m * tmp
        '光源からの座標とモデルの座標を反転させる
        If bbb Then
            If mtr.bl = False Then
                vps = p - tmp
            Else
                vps = tmp - p
            End If
        Else
            If mtr.bl Then
                vps = p - tmp

            Else
                vps = tmp - p


            End If


        End If
        ' Theta's result is divided by π/2, so π/4 gives f = 0.5 and π/2 gives 1; NaN or a
        ' zero-length vps falls back to 1.
        Dim f As Double = vps.Theta(n) / (PI / 2.0#)
        If Double.IsNaN(f) Then
            f = 1
        End If
        If vps.Abs = 0.0# Then
            f = 1.0#
        End If


        '距離による減衰を[0.0#,1.0#]に収める

        Dim kd0 As Double = GetAttenuation(0)
        Dim kd1 As Double = GetAttenuation(1)
        Dim kd2 As Double = GetAttenuation(2)

        Dim diatance As Double = vps.Abs
        ' Example: kd = {1, 0.1, 0} at distance 10 gives 1 / (1 + 1) = 0.5. All-zero coefficients
        ' at distance 0 give 1 / 0 = infinity, which the cap below turns into 1.
        Dim k As Double = 1 / (kd0 + kd1 * diatance + kd2 * diatance * diatance)
        If Double.IsNaN(k) Then
            k = 1
        End If

        If 1.0# < k Then
            k = 1.0#
        End If

        Dim cAm As Color = Color.Black
        Dim cAb As Color = Color.Black

        Dim cAd As Color = Color.Black
        Dim cAs As Color = Color.Black
        Dim s As Double

        ' Ambient term per channel is light × surface × mtr.ka; acol.R = 255, tcol.R = 200, ka =
        ' 0.5 gives 100. CInt rounds halves to even.
        s = CInt((CDbl(acol.R / 255.0#) * CDbl(tcol.R / 255.0#) * mtr.ka) * 255)
        If 255.0# < s Then s = 255.0#
        Dim r As Double = s

        s = CInt((CDbl(acol.G / 255.0#) * CDbl(tcol.G / 255.0#) * mtr.ka) * 255)
        If 255.0# < s Then s = 255.0#
        Dim g As Double = s

        s = CInt((CDbl(acol.B / 255.0#) * CDbl(tcol.B / 255.0#) * mtr.ka) * 255)
        If 255.0# < s Then s = 255.0#
        Dim b As Double = s
        cAm = Color.FromArgb(255, CInt(r), CInt(g), CInt(b))

        ' The point term uses mtr.kb scaled by both the attenuation k and the angle factor f.
        s = CInt((CDbl(pcol.R / 255.0#) * CDbl(tcol.R / 255.0#) * mtr.kb * k * f) * 255)
        If 255.0# < s Then s = 255.0#
        r = s

        s = CInt((CDbl(pcol.G / 255.0#) * CDbl(tcol.G / 255.0#) * mtr.kb * k * f) * 255)
        If 255.0# < s Then s = 255.0#
        g = s

        s = CInt((CDbl(pcol.B / 255.0#) * CDbl(tcol.B / 255.0#) * mtr.kb * k * f) * 255)
        If 255.0# < s Then s = 255.0#
        b = s


        cAb = Color.FromArgb(255, CInt(r), CInt(g), CInt(b))

        ' The directional term recomputes f from the angle between dx and n; dx is not transformed
        ' by m and has no distance attenuation.
        f = dx.Theta(n) / (PI / 2.0#)
        If Double.IsNaN(f) Then
            f = 1
        End If
        If dx.Abs = 0.0# Then
            f = 1.0#
        End If

        s = CInt((CDbl(dcol.R / 255.0#) * CDbl(tcol.R / 255.0#) * mtr.kb * f) * 255)
        If 255.0# < s Then s = 255.0#
        r = s

        s = CInt((CDbl(dcol.G / 255.0#) * CDbl(tcol.G / 255.0#) * mtr.kb * f) * 255)
        If 255.0# < s Then s = 255.0#
        g = s

        s = CInt((CDbl(dcol.B / 255.0#) * CDbl(tcol.B / 255.0#) * mtr.kb * f) * 255)
        If 255.0# < s Then s = 255.0#
        b = s


        cAd = Color.FromArgb(255, CInt(r), CInt(g), CInt(b))

        ' The three terms are added per channel and clamped, so no channel of the result exceeds
        ' 255.
        s = CInt((CDbl(cAm.R / 255.0#) + CDbl(cAb.R / 255.0#) + CDbl(cAd.R / 255.0#)) * 255)

        If 255.0# < s Then s = 255.0#

        r = s

        s = CInt((CDbl(cAm.G / 255.0#) + CDbl(cAb.G / 255.0#) + CDbl(cAd.G / 255.0#)) * 255)

        If 255.0# < s Then s = 255.0#

        g = s

        s = CInt((CDbl(cAm.B / 255.0#) + CDbl(cAb.B / 255.0#) + CDbl(cAd.B / 255.0#)) * 255)

        If 255.0# < s Then s = 255.0#

        b = s


        Return Color.FromArgb(255, CInt(r), CInt(g), CInt(b))
    End Function

#End Region


End Class
End Namespace
