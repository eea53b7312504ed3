' Steps an N-body gravity simulation whose velocities are held as fractions of the speed of light.
' Init must run first, because it stores the MassPoint array and time step and sizes the pairwise
' dx, nrm, av, r and rdx matrices that UpdateFrame reuses on every step. UpdateFrame snapshots
' each body and gets each pair's mutual acceleration from GetA. It then turns the summed
' acceleration into a velocity increment, composes that increment with the velocity through
' VelocityAdd2D/3D, and advances positions by v·dt·CNST_C. The byte helpers serve DoubleCeil,
' which steps a Double up by units in the last place so that the velocity routines can cap speeds
' below 1.
Namespace Gravity
Public Class Euler
    ''' <summary>
    ''' Init replaces these when it is given nonzero values, and GetA divides by CNST_C to express
    ''' accelerations as fractions of c per second.
    ''' </summary>
    Public CNST_G As Double = 6.673E-11                           'Gravitational Constant

    Public CNST_C As Double = 2.99792458E+8               'Speed of Light

    ''' <summary>
    ''' UpdateFrame reads and writes x, x0, x1, v, v1 and a on each body, and it takes the dimension
    ''' for all bodies from mp(0).
    ''' </summary>
    Public mp() As MassPoint
    Public dt As Double
    ''' <summary>
    ''' dx(i,j) is the x1 of body i minus the x1 of body j, and nrm(i,j) is its unit vector. av(i,j)
    ''' is the acceleration body i receives from body j. UpdateFrame fills dx and nrm only for
    ''' i&lt;j, but it fills av in both orders.
    ''' </summary>
    Public dx(,) As Vector
    Public nrm(,) As Vector
    Public av(,) As Vector
    ''' <summary>
    ''' r holds distances only for i&lt;j, and its diagonal stays 0; rdx is a symmetric copy of it.
    ''' </summary>
    Public r(,) As Double
    Public rdx(,) As Double
    ''' <summary>
    ''' Works on IEEE 754 Double bytes in BitConverter order. Bytes 0–5 and byte 7 come from db.
    ''' Byte 6 keeps its low nibble, which holds the top fraction bits, and takes ee(0) into its
    ''' high nibble, which holds the lowest four exponent bits.
    ''' </summary>
    Public Function AndExponent(ByVal db() As Byte, ByVal ee() As Byte) As Byte()
        Dim ret(7) As Byte
        For i As Integer = 0 To 5
            ret(i) = db(i)
        Next
        ret(6) = db(6) And &HF
        ret(6) = ret(6) Or (ee(0) << 4)
        ret(7) = db(7)
        Return ret
    End Function
    Public Function Exponent2Bytes(ByVal i As Long) As Byte()
        Return BitConverter.GetBytes(i)
    End Function

    ''' <summary>
    ''' Reads only the lowest four exponent bits, so the result is 0–15; for 1.0 it gives 15.
    ''' </summary>
    Public Function Bytes2Exponent(ByVal b() As Byte) As Long
        Dim ret(7) As Byte
        ret(0) = (b(6) And &HF0) >> 4
        Return BitConverter.ToInt64(ret, 0)
    End Function


    ''' <summary>
    ''' Combines the 52 fraction bits of df with the sign and exponent bits of db.
    ''' </summary>
    Public Function AndFraction(ByVal db() As Byte, ByVal df() As Byte) As Byte()
        Dim ret(7) As Byte
        For i As Integer = 0 To 5
            ret(i) = df(i)
        Next
        ret(6) = df(6) And &HF
        ret(6) = ret(6) Or (db(6) And &HF0)
        ret(7) = db(7)
        Return ret
    End Function

    Public Function Fraction2Bytes(ByVal i As Long) As Byte()
        Dim ret() As Byte
        ret = BitConverter.GetBytes(i)
        Return ret
    End Function

    ''' <summary>
    ''' Returns the 52-bit fraction as a Long by clearing the exponent nibble of byte 6 and all of
    ''' byte 7.
    ''' </summary>
    Public Function Bytes2Fraction(ByVal b() As Byte) As Long
        Dim ret(7) As Byte
        For i As Integer = 0 To 5
            ret(i) = b(i)
        Next
        ret(6) = b(6) And &HF
        ret(7) = 0
        Return BitConverter.ToInt64(ret, 0)
    End Function

    Public Function Bytes2Double(ByVal b() As Byte) As Double
        Return BitConverter.ToDouble(b, 0)
    End Function
    Public Function Double2Bytes(ByVal d As Double) As Byte()
        Dim ret() As Byte
        ret = BitConverter.GetBytes(d)
        Return ret
    End Function
    ''' <summary>
    ''' Adds 2^(n-1) to the fraction, moving d up by that many units in the last place; when n is 1
    ''' or less, t stays 1. For d = 1.0 the fraction is 0 and becomes 1, so the result is
    ''' 1.0000000000000002. This is why a test of 1 &lt; DoubleCeil(m, 1) also catches a magnitude
    ''' of exactly 1.
    ''' </summary>
    Public Function DoubleCeil(ByVal d As Double, ByVal n As Integer) As Double
        Dim b As Byte() = Double2Bytes(d)
        Dim f As Long = Bytes2Fraction(b)
        Dim t As Long = 1
        For i As Integer = 1 To n - 1
            t = t * 2
        Next
        f = f + t
        Dim fb() As Byte = Fraction2Bytes(f)
        ' Bit 4 of byte 6 is bit 52, which is set only when the fraction overflows. In that case
        ' the exponent is bumped and AndFraction drops the bit, so the largest Double below 2
        ' steps to 2.0.
        If fb(6) And &H10 Then
            Dim e As Long = Bytes2Exponent(b)
            e = e + 1
            Dim eb() As Byte = Exponent2Bytes(e)
            b = AndExponent(b, eb)
            ' Past 15 the low nibble wraps to 0 and the carry goes into the exponent bits of byte 7.
            If e = 16 Then b(7) = CByte(b(7) + 1)
        End If
        b = AndFraction(b, fb)
        Dim ret As Double = Bytes2Double(b)
        Return ret
    End Function
    ''' <summary>
    ''' A zero a returns v unchanged. ag = tanh(|a|·dt), and ca = (|v|+ag)/(|v|·ag+1) is the
    ''' relativistic sum of the two speeds; v + a·dt is divided by ca only when ca exceeds 1.
    ''' UpdateFrame passes a zero v, so ca equals ag, which is below 1, and the result is plain
    ''' a·dt.
    ''' </summary>
    Public Function VelocityAccl2D(ByVal v As Vector, ByVal a As Vector, ByVal dt As Double) As Vector
        If a.Abs = 0 Then
            Return v
        End If
        ' When |v| is above 1, the smaller component is recomputed so that |v| becomes 1; for
        ' example, (0.9, 0.9) becomes (0.9, 0.4359).
        If 1 < v.Abs Then
            If v.x(1) <= v.x(0) Then
                v.x(1) = Math.Sqrt(1 - (v.x(0) * v.x(0)))
            End If
            If v.x(0) < v.x(1) Then
                v.x(0) = Math.Sqrt(1 - (v.x(1) * v.x(1)))
            End If
        End If

        Dim av As Double = v.Abs
        Dim aa As Double = a.Abs
        Dim ag As Double = Math.Tanh(aa * dt)

        Dim ca As Double = (av + ag) / (av * ag + 1)

        Dim ret As Vector = v + a * dt
        If 1 < ca Then
            ret /= ca
        End If
        Return ret
    End Function

    Public Function VelocityAccl3D(ByVal v As Vector, ByVal a As Vector, ByVal dt As Double) As Vector
        If a.Abs = 0 Then
            Return v
        End If
        ' The largest component is kept and the other two each become sqrt((1 - largest²)/2),
        ' which gives x² + 2·(1-x²)/2 = 1.
        If 1 < v.Abs Then
            If v.x(1) <= v.x(0) And v.x(2) <= v.x(0) Then
                v.x(1) = Math.Sqrt((1 - (v.x(0) * v.x(0))) / 2)
                v.x(2) = Math.Sqrt((1 - (v.x(0) * v.x(0))) / 2)
            End If
            If v.x(2) <= v.x(1) And v.x(0) < v.x(1) Then
                v.x(2) = Math.Sqrt((1 - (v.x(1) * v.x(1))) / 2)
                v.x(0) = Math.Sqrt((1 - (v.x(1) * v.x(1))) / 2)
            End If
            If v.x(0) < v.x(2) And v.x(1) < v.x(2) Then
                v.x(0) = Math.Sqrt((1 - (v.x(2) * v.x(2))) / 2)
                v.x(1) = Math.Sqrt((1 - (v.x(2) * v.x(2))) / 2)
            End If

        End If
        Dim av As Double = v.Abs
        Dim aa As Double = a.Abs
        Dim ag As Double = Math.Tanh(aa * dt)

        Dim ca As Double = (av + ag) / (av * ag + 1)

        Dim ret As Vector = v + a * dt
        If 1 < ca Then
            ret /= ca
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Both velocities are fractions of c. If either one is zero, the other is returned, divided by
    ''' its DoubleCeil magnitude when that exceeds 1. Otherwise both are padded to three components
    ''' and rotated about O by t, the angle between vt0 and u. They are then combined with the
    ''' velocity-addition formula, which treats component 0 as parallel to v0, rotated back by -t
    ''' and capped. Only the first two components are returned.
    ''' </summary>
    Public Function VelocityAdd2D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim ret As New Vector(v0.x.Length)                       'Return Vector
        Dim v1absDF As Double = v1.Abs
        v1absDF = DoubleCeil(v1absDF, 1)
        If v0.Abs() = 0 Then
            If 1 < v1absDF Then
                For i As Integer = 0 To v0.x.Length - 1
                    ret.x(i) = v1.x(i) / v1absDF
                Next
            Else
                ret = v1
            End If
            VelocityAdd2D = ret
        Else
            ' v1absDF is reused here to hold the ceiled magnitude of v0.
            v1absDF = v0.Abs
            v1absDF = DoubleCeil(v1absDF, 1)
            If v1.Abs = 0 Then
                If 1 < v1absDF Then
                    For i As Integer = 0 To v0.x.Length - 1
                        ret.x(i) = v0.x(i) / v1absDF
                    Next
                Else
                    ret = v0
                End If
                VelocityAdd2D = ret
            Else
                Dim tv1 As New Vector(3)                 '3Dimentional Vector
                ' Holds v0.Abs, the plain magnitude, which the formulas below use as the frame
                ' speed.
                Dim v0absSQ As Double = v0.Abs()
                Dim vt1 As New Vector(3)                 'Vector of v1 & Theta Correction(Replaced)
                Dim vt0 As New Vector(3)                 'Vector of v0 & Theta Correction(Replaced)
                Dim i As Integer

                For i = 0 To v0.x.Length - 1  'Copy Element
                    vt1.x(i) = v1.x(i)                      'Expand
                    vt0.x(i) = v0.x(i)
                Next
                ' After the loop, i equals v0.x.Length, which is 2, so these lines set the third
                ' component to 0.
                vt1.x(i) = 0                        'Fill 0
                vt0.x(i) = 0

                Dim u As Vector = tv1.UnitVec(0)
                'Theta Correction(1)
                Dim O As Vector = vt0.Cross(u)

                Dim t As Double = vt0.Theta(u)
                ' A NaN angle from vt0 falls back to the angle from vt1, and to 0 (no rotation) if
                ' that is also NaN; both rotations below need a finite t.
                If Double.IsNaN(t) Then
                    t = vt1.Theta(u)
                    If Double.IsNaN(t) Then
                        t = 0
                    Else
                        vt0 = vt1.RotAxis(O, t)
                    End If
                Else
                    vt0 = vt0.RotAxis(O, t)
                End If
                'Theta Correction
                vt1 = vt1.RotAxis(O, t)
                'Same angle vt1 to O

                If vt1.x(0) * v0absSQ = -1 Then
                    vt1.x(0) = -0.9999999999999999 'Force nearly -1
                End If

                ' The parallel component is (u+v)/(1+u·v) with v = |v0|, so 0.5 with |v0| = 0.5
                ' gives 1.0/1.25 = 0.8. The perpendicular components share this denominator, which
                ' the guard above keeps from being exactly zero, and are scaled by sqrt(1-|v0|²).
                tv1.x(0) = (vt1.x(0) + v0absSQ) / (vt1.x(0) * v0absSQ + 1)
                tv1.x(1) = vt1.x(1) / (vt1.x(0) * v0absSQ + 1) * Math.Sqrt(1 - (v0absSQ * v0absSQ))
                tv1.x(2) = vt1.x(2) / (vt1.x(0) * v0absSQ + 1) * Math.Sqrt(1 - (v0absSQ * v0absSQ))

                'Theta Correction(2)
                tv1 = tv1.RotAxis(O, -t)
                v1absDF = tv1.Abs
                v1absDF = DoubleCeil(v1absDF, 1)
                ' A magnitude of 1 or more is divided by its slightly larger ceiling, which leaves
                ' it just under 1.
                If 1 < v1absDF Then
                    For i = 0 To v0.x.Length - 1
                        ret.x(i) = tv1.x(i) / v1absDF
                    Next
                Else
                    For i = 0 To v0.x.Length - 1
                        ret.x(i) = tv1.x(i)
                    Next
                End If
                Return ret
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Follows the same steps as VelocityAdd2D, but all three components are copied and returned,
    ''' so no zero-fill is needed.
    ''' </summary>
    Public Function VelocityAdd3D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim ret As New Vector(v0.x.Length)                       'Return Vector
        Dim v1absDF As Double = v1.Abs
        v1absDF = DoubleCeil(v1absDF, 1)
        If v0.Abs() = 0 Then
            If 1 < v1absDF Then
                For i As Integer = 0 To v0.x.Length - 1
                    ret.x(i) = v1.x(i) / v1absDF
                Next
            Else
                ret = v1
            End If
            VelocityAdd3D = ret
        Else
            v1absDF = v0.Abs
            v1absDF = DoubleCeil(v1absDF, 1)
            If v1.Abs = 0 Then
                If 1 < v1absDF Then
                    For i As Integer = 0 To v0.x.Length - 1
                        ret.x(i) = v0.x(i) / v1absDF
                    Next
                Else
                    ret = v0
                End If
                VelocityAdd3D = ret
            Else
                Dim tv1 As New Vector(3)                 '3Dimentional Vector
                Dim v0absDF As Double = v0.Abs()
                Dim vt1 As New Vector(3)                 'Vector of v1 & Theta Correction(Replaced)
                Dim vt0 As New Vector(3)                 'Vector of v0 & Theta Correction(Replaced)

                For i As Integer = 0 To v0.x.Length - 1  'Copy Element
                    vt1.x(i) = v1.x(i)                      'Expand
                    vt0.x(i) = v0.x(i)
                Next
                Dim u As Vector = tv1.UnitVec(0)
                Dim O As Vector = vt0.Cross(u)
                Dim t As Double = vt0.Theta(u)
                If Double.IsNaN(t) Then
                    t = vt1.Theta(u)
                    If Double.IsNaN(t) Then
                        t = 0
                    Else
                        vt0 = vt1.RotAxis(O, t)
                    End If
                Else
                    vt0 = vt0.RotAxis(O, t)
                End If
                'Theta Correction
                vt1 = vt1.RotAxis(O, t)
                'Same angle vt1 to O
                tv1.x(0) = (vt1.x(0) + v0absDF) / (vt1.x(0) * v0absDF + 1)
                tv1.x(1) = vt1.x(1) / (vt1.x(0) * v0absDF + 1) * Math.Sqrt(1 - (v0absDF * v0absDF))
                tv1.x(2) = vt1.x(2) / (vt1.x(0) * v0absDF + 1) * Math.Sqrt(1 - (v0absDF * v0absDF))

                'Theta Correction(2)
                tv1 = tv1.RotAxis(O, -t)
                v1absDF = tv1.Abs
                v1absDF = DoubleCeil(v1absDF, 1)
                If 1 < v1absDF Then
                    For i As Integer = 0 To v0.x.Length - 1
                        ret.x(i) = tv1.x(i) / v1absDF
                    Next
                Else
                    For i As Integer = 0 To v0.x.Length - 1
                        ret.x(i) = tv1.x(i)
                    Next
                End If
                Return ret
            End If
        End If
    End Function

    Public Function GetSRadius(ByVal mass As Double, ByVal cc As Double, ByVal cg As Double) As Double
        ' Computes 2·cg·mass/cc² from the arguments rather than from the fields.
        Return (2 * cg * mass) / (cc * cc)
    End Function

    Public Function ToSchwartz(ByVal v As Double) As Double
        ' GetA multiplies by 1 plus this value; at v = 0.1 it gives 0.03, a 3% stronger pull.
        Return 3 * v * v
    End Function


    ''' <summary>
    ''' Outside the body (mr &lt;= r) the result is G·m/r², and inside it is G·m/mr²·(r/mr). With m
    ''' = 1E10, r = 10 and mr = 1, it gives 6.673E-3, or about 2.226E-11 after dividing by CNST_C.
    ''' With r = 0.5 it gives 0.33365 before the division.
    ''' </summary>
    Public Function GetA(ByVal r As Double, ByVal m As Double, ByVal mr As Double, ByVal v As Double) As Double
        If r = 0 Then Return 0
        Dim m0r As Double = 1
        If mr <= r Then
            mr = r
        Else
            m0r = r / mr
        End If
        Dim a As Double = (CNST_G * (m / mr / mr) * m0r)
        a = a * (1 + ToSchwartz(v))
        ' A negative or NaN value becomes 0, so it adds nothing to the summed acceleration.
        If a < 0 Or Double.IsNaN(a) Then Return 0
        Return a / CNST_C
    End Function
    Public Sub UpdateFrame()
        ' x1 and v1 freeze the state before the step, so every pair uses the same positions even
        ' though the last loop moves bodies one at a time. Zeroing a stops accelerations from
        ' carrying over between steps.
        For i As Integer = 0 To mp.Length - 1
            For j As Integer = 0 To mp(0).x.x.Length - 1
                mp(i).x1.x(j) = mp(i).x.x(j)
                mp(i).x0.x(j) = mp(i).x.x(j)
                mp(i).v1.x(j) = mp(i).v.x(j)
                mp(i).a.x(j) = 0
            Next
        Next
        ' Each pair i<j is visited once and writes both av(i,j) and av(j,i); av(i,i) stays as Init
        ' left it.
        For i As Integer = 0 To mp.Length - 1 - 1
            For j As Integer = i + 1 To mp.Length - 1
                dx(i, j) = mp(i).x1 - mp(j).x1
                nrm(i, j) = dx(i, j) / dx(i, j).Abs
                r(i, j) = dx(i, j).Abs
                Dim vx As New Vector(3)
                Dim vz As New Vector(3)
                Dim vy As New Vector(3)
                Dim vt0 As New Vector(3)
                Dim vt1 As New Vector(3)
                ' vz is normal to the separation vt0 and to body i's velocity vt1, and vy = vt0 ×
                ' vz is perpendicular to the separation within their plane. vx, the projection of
                ' vt1 onto vy, gives the transverse speed passed to GetA.
                For k As Integer = 0 To dx(i, j).x.Length - 1
                    vt0.x(k) = dx(i, j).x(k)
                    vt1.x(k) = mp(i).v1.x(k)
                Next
                ' A zero separation skips the frame, so vx keeps its new value; the second half
                ' skips as well because it tests the same dx.
                If vt0.Abs = 0 Then
                    GoTo Label001
                End If
                ' Equal vectors would have a zero cross product, so a unit axis is used instead,
                ' switching to the second axis when vt0 is the first one.
                If vt0 = vt1 Then
                    If vt0 = vz.UnitVec(0) Then
                        vz = vt0.Cross(vz.UnitVec(1))
                    Else
                        vz = vt0.Cross(vz.UnitVec(0))
                    End If
                Else
                    vz = vt0.Cross(vt1)
                End If
                If vt0 = vz Then
                    vy = vt0
                Else
                    vy = vt0.Cross(vz)
                End If
                vx = vt1.ProjectAxis(vy)
Label001:
                Dim ta As Double = GetA(r(i, j), mp(j).mass, mp(j).r, vx.Abs)
                ' nrm points from j toward i, so negating it pulls i toward j, with a strength
                ' based on j's mass and radius.
                Dim a As Vector = nrm(i, j) * ta * -1
                For k As Integer = 0 To a.x.Length - 1
                    av(i, j).x(k) = a.x(k)
                Next
                For k As Integer = 0 To dx(i, j).x.Length - 1
                    vt0.x(k) = dx(i, j).x(k)
                    vt1.x(k) = mp(j).v1.x(k)
                Next

                If vt0.Abs = 0 Then
                    GoTo Label002
                End If

                If vt0 = vt1 Then
                    If vt0 = vz.UnitVec(0) Then
                        vz = vt0.Cross(vz.UnitVec(1))
                    Else
                        vz = vt0.Cross(vz.UnitVec(0))
                    End If
                Else
                    vz = vt0.Cross(vt1)
                End If

                If vt0 = vz Then
                    vy = vt0
                Else
                    vy = vt0.Cross(vz)
                End If
                vx = vt1.ProjectAxis(vy)
Label002:
                ta = GetA(r(i, j), mp(i).mass, mp(i).r, vx.Abs)
                ' The unnegated nrm pulls j toward i, using i's mass and radius.
                Dim af As Vector = nrm(i, j) * ta
                For k As Integer = 0 To af.x.Length - 1
                    av(j, i).x(k) = af.x(k)
                Next
            Next
        Next
        For i As Integer = 0 To mp.Length - 1
            Dim sumA As New Vector(mp(0).x.x.Length)
            For j As Integer = 0 To mp.Length - 1
                For k As Integer = 0 To mp(i).v.x.Length - 1
                    ' Sums row i of av, where av(i,i) contributes nothing because it is never
                    ' written after Init.
                    mp(i).a.x(k) = mp(i).a.x(k) + av(i, j).x(k)
                Next
            Next
            Dim addv As Vector = New Vector(0)
            If mp(i).v.x.Length - 1 = 2 Then
                addv = VelocityAccl3D(New Vector(3), mp(i).a, dt)
            ElseIf mp(i).v.x.Length - 1 = 1 Then
                addv = VelocityAccl2D(New Vector(2), mp(i).a, dt)
            End If
            For j As Integer = 0 To mp(i).v.x.Length - 1
                sumA.x(j) = addv.x(j)
            Next
            If mp(0).x.x.Length = 3 Then
                ' The increment is composed relativistically, and the cap in the velocity routines
                ' keeps the new |v| below 1.
                mp(i).v = VelocityAdd3D(mp(i).v, sumA)
            ElseIf mp(0).x.x.Length = 2 Then
                mp(i).v = VelocityAdd2D(mp(i).v, sumA)
            End If
            For j As Integer = 0 To mp(i).x.x.Length - 1
                ' v is a fraction of c, so v = 0.01 and dt = 1 move a body 2997924.58 per step.
                mp(i).x.x(j) = mp(i).x.x(j) + ((mp(i).v.x(j) * dt) * CNST_C)
            Next
            ' r(i,i) is 0, so the diagonal of rdx is reset to 0 here.
            For j As Integer = i To mp.Length - 1
                rdx(i, j) = r(i, j)
                rdx(j, i) = r(i, j)
            Next
        Next

    End Sub
    ''' <summary>
    ''' A zero cc or cg keeps the current constant.
    ''' </summary>
    Public Sub Init(ByVal pmp() As MassPoint, ByVal pdt As Double, ByVal cc As Double, ByVal cg As Double)
        mp = pmp
        dt = pdt
        If Not cc = 0 Then CNST_C = cc
        If Not cg = 0 Then CNST_G = cg
        ReDim rdx(mp.Length - 1, mp.Length - 1)
        ReDim dx(mp.Length - 1, mp.Length - 1)
        ReDim nrm(mp.Length - 1, mp.Length - 1)
        ReDim av(mp.Length - 1, mp.Length - 1)
        ReDim r(mp.Length - 1, mp.Length - 1)
        ' Each cell, including the diagonal, gets its own Vector of mp(0)'s dimension, so
        ' UpdateFrame can write into av(i,j).x without allocating.
        For i As Integer = 0 To mp.Length - 1
            For j As Integer = i To mp.Length - 1
                dx(i, j) = New Vector(mp(0).x.x.Length)
                nrm(i, j) = New Vector(mp(0).x.x.Length)
                av(i, j) = New Vector(mp(0).x.x.Length)
                r(i, j) = 0
                dx(j, i) = New Vector(mp(0).x.x.Length)
                nrm(j, i) = New Vector(mp(0).x.x.Length)
                av(j, i) = New Vector(mp(0).x.x.Length)
                r(j, i) = 0
            Next
        Next
        For i As Integer = 0 To mp.Length - 1
            For j As Integer = i To mp.Length - 1
                Dim rt As Double = 0
                If Not i = j Then
                    dx(i, j) = mp(i).x1 - mp(j).x1
                    dx(j, i) = mp(j).x1 - mp(i).x1

                Else
                    ' The diagonal uses this body's x1 minus its x0, so rdx(i,i) starts as that
                    ' displacement length.
                    dx(i, j) = mp(i).x1 - mp(j).x0
                End If
                For k As Integer = 0 To mp(0).x.x.Length - 1
                    rt = rt + (dx(i, j).x(k) * dx(i, j).x(k))
                Next
                rdx(i, j) = Math.Sqrt(rt)
                rdx(j, i) = Math.Sqrt(rt)
            Next
        Next
    End Sub
    Public Sub Init(ByVal pmp() As MassPoint, ByVal pdt As Double)
        ' Passing 0 for both constants keeps the field defaults.
        Init(pmp, pdt, 0, 0)
    End Sub

End Class
End Namespace
