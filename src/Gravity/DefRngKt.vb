' Advances a set of mass points one time step at a time, and draws spheres on a Graphics surface.
' RngKt.Init sizes every pairwise and per-body array from the MassPoint array, and Init must run
' before accel or UpdateFrame. accel fills each body's acceleration a from pair forces and from
' optional damping and constant terms. UpdateFrame runs four accel-evaluated stages, blends
' positions with weights 1, 2, 2, 1 over 6, and combines velocities through VelocityAdd2D or
' VelocityAdd3D, which use DoubleCeil to keep magnitudes at or below 1. Positions advance by
' velocity times dt times CNST_C, so velocities are held as fractions of CNST_C. Sphere.Render
' maps a SphereData center through camera and local matrices, and then through an Infinity or a
' Frustum projection, to an ellipse.
Namespace Gravity
''' <summary>
''' Holds simulation state as public arrays indexed by body (0..n) and by coordinate (0..dms). In
''' pow, aa and ap, (i, j) describes the effect on body i from j and (j, i) the reverse, while accel
''' fills dx, nrm and r only for i &lt; j.
''' </summary>
Public Class RngKt
    ''' <summary>
    ''' Init replaces either default only when the value passed to it is nonzero. GetA divides by
    ''' CNST_C, and UpdateFrame multiplies each position step by it.
    ''' </summary>
    Public CNST_G As Double = 0.00000000006673
    Public CNST_C As Double = 299792458
#Region "構築子"
    ''' <summary>
    ''' dms is the highest coordinate index (2 for three coordinates) and n the highest body index;
    ''' Init sets both from the MassPoint array.
    ''' </summary>
    Public dms As Integer
    Public n As Integer
    Public mp As MassPoint()
    Public dt As Double
#End Region
#Region "手続き用変数"
    Public rdx(,) As Double
    ''' <summary>
    ''' dx holds x1 of i minus x1 of j, and nrm holds its unit direction, so nrm points from j
    ''' toward i.
    ''' </summary>
    Public dx(,) As Vector
    Public nrm(,) As Vector
    Public pow(,) As Double
    ''' <summary>
    ''' ik and im keep four stages (rows 0 to 3) of position and velocity increments per body for
    ''' UpdateFrame.
    ''' </summary>
    Public ik(,) As Vector
    Public im(,) As Vector
    Public r(,) As Double    'distance between massPoints
    ''' <summary>
    ''' aa scales each directed force scalar, and Init sets aa(i, j) to minus the mass of i. al is
    ''' subtracted from the distance before the force law, and ap picks the law: 0 constant, -2
    ''' inverse square, -1 GetA, 1 linear in distance.
    ''' </summary>
    Public aa(,) As Double
    Public al(,) As Double
    Public ap(,) As Integer
    ''' <summary>
    ''' Per-body coefficients, each divided by the body's mass in accel: b multiplies velocity, c
    ''' multiplies squared speed along the velocity direction, and d is a constant force.
    ''' </summary>
    Public b As Double()
    Public c As Double()
    Public d As Vector()
    ''' <summary>
    ''' Stage weights: coef(k+1) divides the step toward the next trial point (2, 2, 1), and coef(k)
    ''' weights each stage in the running sums (1, 2, 2).
    ''' </summary>
    Public coef As Double() = {1, 2, 2, 1}
    ''' <summary>
    ''' Switches for the four acceleration terms in accel: pair forces, viscous b, drag c and
    ''' constant d. Init turns on only swa.
    ''' </summary>
    Public swa As Boolean = True
    Public swb As Boolean = True
    Public swc As Boolean = True
    Public swd As Boolean = True
    ''' <summary>
    ''' Rebuilds mp(i).a for every body from the trial positions x1 and velocities v1, so
    ''' UpdateFrame must set those before each call. Pair geometry and force scalars are recomputed
    ''' only when swa is on. Speed va and direction vn are recomputed when swa or swc is on, since
    ''' the drag term reads them.
    ''' </summary>
    Sub accel()
        Dim i, j, k As Integer
        Dim tmp As Double = 0
        '相対位置ベクトルdx、距離r、
        '加速度ベクトルnrm、スカラーpowを計算する
        If swa Or swc Then
            For i = 0 To n
                If swa Then
                    For j = i + 1 To n
                        tmp = 0
                        dx(i, j) = mp(i).x1 - mp(j).x1
                        ' tmp sums the squared components, so r is the Euclidean length of dx over
                        ' indices 0..dms.
                        For k = 0 To dms
                            tmp += dx(i, j).x(k) * dx(i, j).x(k)
                        Next
                        r(i, j) = Math.Sqrt(tmp)

                        '距離が０の時の処理
                        For k = 0 To dms
                            ' Coincident bodies have no direction, so only x(0) is set to 1 and
                            ' the other components are left as they were.
                            If r(i, j) <> 0 Then
                                nrm(i, j).x(k) = dx(i, j).x(k) / r(i, j)
                            Else
                                nrm(i, j).x(0) = 1
                            End If
                        Next


                        '加速度スカラーの計算
                        r(i, j) = r(i, j) - al(i, j)

                        ' ap = 0 gives a scalar of 1 before the aa factor. For -2, a distance of 2
                        ' after subtracting al gives 1/4, and a zero distance gives 0 instead of a
                        ' division by zero.
                        If ap(i, j) = 0 Then pow(i, j) = 1
                        If ap(i, j) = -2 Then
                            If r(i, j) <> 0 Then
                                pow(i, j) = 1 / r(i, j) / r(i, j)
                            Else
                                pow(i, j) = 0
                            End If
                        End If

                        ' Same rules for the reverse direction, using the same shifted distance.
                        If ap(j, i) = 0 Then pow(j, i) = 1
                        If ap(j, i) = -2 Then
                            If r(i, j) <> 0 Then
                                pow(j, i) = 1 / r(i, j) / r(i, j)
                            Else
                                pow(j, i) = 0
                            End If
                        End If

                        ' GetA law for the pull on i. ab is the separation and va is the velocity
                        ' of i; up and ev come from Cross, and velb is va passed through
                        ' ProjectAxis with ev. The length of velb is the v given to GetA, together
                        ' with the mass and r of body j; when ab is zero, velb stays the zero
                        ' vector.
                        If ap(i, j) = -1 Then
                            '相対速度ベクトルを計算
                            Dim velb As New Vector(3)
                            Dim up As New Vector(3)
                            Dim ev As New Vector(3)
                            Dim ab As New Vector(3)
                            Dim va As New Vector(3)
                            Dim a As Double
                            For k = 0 To dx(i, j).x.Length - 1
                                ab.x(k) = dx(i, j).x(k)
                                va.x(k) = mp(i).v1.x(k)
                            Next
                            If ab.Abs <> 0 Then
                                ' When ab equals va, up is built from a unit axis instead: axis 0,
                                ' or axis 1 when ab itself equals axis 0.
                                If ab = va Then
                                    If ab = up.UnitVec(0) Then
                                        up = ab.Cross(up.UnitVec(1))
                                    Else
                                        up = ab.Cross(up.UnitVec(0))
                                    End If
                                Else
                                    up = ab.Cross(va)
                                End If
                                If ab = up Then
                                    ev = ab
                                Else
                                    ev = ab.Cross(up)
                                End If
                                velb = va.ProjectAxis(ev)
                            End If
                            ' GetA receives r(i, j) after the al shift.
                            a = GetA(r(i, j), mp(j).mass, mp(j).r, velb.Abs)
                            pow(i, j) = a
                        End If

                        ' Mirror of the block above for the pull on j: the separation is negated,
                        ' the velocity is that of j, and GetA gets the mass and r of body i.
                        If ap(j, i) = -1 Then
                            '相対速度ベクトルを計算
                            Dim velc As New Vector(3)
                            Dim u As New Vector(3)
                            Dim ev As New Vector(3)
                            Dim a As New Vector(3)
                            Dim b As New Vector(3)
                            Dim va As Double
                            For k = 0 To dx(i, j).x.Length - 1
                                a.x(k) = -dx(i, j).x(k)
                                b.x(k) = mp(j).v1.x(k)
                            Next
                            If a.Abs <> 0 Then
                                If a = b Then
                                    If a = u.UnitVec(0) Then
                                        u = a.Cross(u.UnitVec(1))
                                    Else
                                        u = a.Cross(u.UnitVec(0))
                                    End If
                                Else
                                    u = a.Cross(b)
                                End If
                                If a = u Then
                                    ev = a
                                Else
                                    ev = a.Cross(u)
                                End If
                                velc = b.ProjectAxis(ev)
                            End If
                            va = GetA(r(i, j), mp(i).mass, mp(i).r, velc.Abs)
                            pow(j, i) = va
                        End If

                        ' ap = 1 makes the scalar grow with distance; for example, a shifted
                        ' distance of 3 gives 3 before the aa factor.
                        If ap(i, j) = 1 Then pow(i, j) = r(i, j)
                        If ap(j, i) = 1 Then pow(j, i) = r(i, j)

                        ' aa is applied after every law. With the Init default of minus the body's
                        ' own mass, the later division by that mass leaves minus the law value
                        ' along nrm(i, j), which moves i toward j.
                        pow(i, j) = pow(i, j) * aa(i, j)
                        pow(j, i) = pow(j, i) * aa(j, i)
                    Next
                End If
                '速度ベクトルの単位ベクトル
                Dim absva As Double = 0
                ' vn is refreshed only when the speed is nonzero, so a body at rest keeps its
                ' earlier direction; the drag term still adds zero because it multiplies by va
                ' squared.
                For k = 0 To dms
                    absva += mp(i).v1.x(k) * mp(i).v1.x(k)
                Next
                mp(i).va = Math.Sqrt(absva)
                For k = 0 To dms
                    If mp(i).va <> 0 Then mp(i).vn.x(k) = mp(i).v1.x(k) / mp(i).va
                Next
            Next
        End If

        ' Accelerations are cleared first because every term below adds into a.
        For i = 0 To n
            For k = 0 To dms
                mp(i).a.x(k) = 0
            Next
        Next

        For i = 0 To n
            '重力による加速度
            If swa Then
                ' Each unordered pair is visited once (j > i) and adds to both bodies, using nrm
                ' for i and its negation for j.
                If i <> n Then
                    For j = i + 1 To n
                        Dim acl As New Vector(dms + 1)
                        For k = 0 To dms
                            acl.x(k) = nrm(i, j).x(k) * pow(i, j) / mp(i).mass
                            mp(i).a.x(k) += acl.x(k)
                            acl.x(k) = -nrm(i, j).x(k) * pow(j, i) / mp(j).mass
                            mp(j).a.x(k) += acl.x(k)
                        Next
                    Next
                End If
            End If
            '粘性による減衰
            If swb Then
                Dim acl As New Vector(dms + 1)
                For k = 0 To dms
                    ' Viscous term: a gains v times b(i) over mass, so a negative b opposes the
                    ' motion.
                    acl.x(k) = mp(i).v1.x(k) * b(i) / mp(i).mass
                    mp(i).a.x(k) += acl.x(k)
                Next
            End If
            '運動抵抗による減衰
            If swc Then
                Dim acl As New Vector(dms + 1)
                For k = 0 To dms
                    ' vn times va squared equals v times its length. For example, speed 0.2 with c
                    ' = -1 and mass 1 adds -0.04 along the velocity direction.
                    acl.x(k) = mp(i).vn.x(k) * mp(i).va * mp(i).va * c(i) / mp(i).mass
                    mp(i).a.x(k) += acl.x(k)
                Next
            End If
            '定加速度
            If swd Then
                Dim acl As New Vector(dms + 1)
                For k = 0 To dms
                    ' d(i) acts as a constant force, so a body of mass 2 gets half of it as
                    ' acceleration.
                    acl.x(k) = d(i).x(k) / mp(i).mass
                    mp(i).a.x(k) += acl.x(k)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes one step of length dt in four stages. Stages 0 to 2 build trial states from the start
    ''' state x, v plus a fraction of the latest increment, and the final stage combines all
    ''' increments. x and v change only at the end.
    ''' </summary>
    Sub UpdateFrame()
        Dim i, j, k As Integer

        ' Seeds the trial state from the committed state and clears the running sums w (positions)
        ' and w1 (velocities) before the first accel.
        For i = 0 To n
            For j = 0 To dms
                mp(i).x1.x(j) = mp(i).x.x(j)
                mp(i).x0.x(j) = mp(i).x.x(j)
                mp(i).v1.x(j) = mp(i).v.x(j)
                mp(i).w.x(j) = 0
                mp(i).w1.x(j) = 0
            Next
        Next

        '前処理
        accel()

        ' In stage k, ik is the position increment from the latest trial velocity, scaled by
        ' CNST_C. For example, v1 = 0.1, dt = 2 and CNST_C = 1 give 0.2, so the next trial
        ' position is x + 0.1 for k = 0 and 1 and x + 0.2 for k = 2.
        For k = 0 To 2
            For i = 0 To n
                Dim imax As New Vector(dms + 1)     'im１０
                Dim imai As New Vector(dms + 1)     'im１１
                Dim ima As New Vector(dms + 1)      '計算過程
                Dim imc As New Vector(dms + 1)      '計算過程
                ik(k, i) = mp(i).v1 * dt * CNST_C
                'x1 = x0 + ik10 / 2
                mp(i).x1 = mp(i).x + ik(k, i) / coef(k + 1)
                mp(i).x0 = mp(i).x1
                'w1 = w0 + ik10*corf(1)
                mp(i).w = mp(i).w + ik(k, i) * coef(k)
                'im10=a(x1,v0)*dt
                Dim tmp As New Vector(0)
                ' With a zero start vector, VelocityAccl returns either that zero vector (zero a)
                ' or a times dt, because c then equals tanh(|a| dt), which stays below 1. Either
                ' way im is a times dt.
                If dms = 2 Then
                    tmp = VelocityAccl3D(New Vector(3), mp(i).a, dt)
                ElseIf dms = 1 Then
                    tmp = VelocityAccl2D(New Vector(2), mp(i).a, dt)
                End If
                For j = 0 To dms
                    im(k, i).x(j) = tmp.x(j)
                Next
                'imh11 = im11 / 2
                ima = im(k, i) / coef(k + 1)
                'im11 = im10*corf(1)
                imc = im(k, i) * coef(k)
                'v = v0 + imh11
                For j = 0 To dms
                    mp(i).v1.x(j) = mp(i).v.x(j) + ima.x(j)
                    mp(i).w1.x(j) = mp(i).w1.x(j) + imc.x(j)
                Next
            Next
            ' accel runs only after every body has its new x1 and v1, because pair forces read the
            ' trial positions of both bodies.
            accel()
        Next
        '第４のしらみつぶし
        For i = 0 To n
            ' k is 3 after the loop, so ik(k, i) and im(k, i) are row 3. The position becomes x +
            ' (w + ik(3)) / 6, so stage increments of 0.6 each give x + (0.6 + 1.2 + 1.2 + 0.6) /
            ' 6 = x + 0.6.
            Dim x4 As New Vector(dms + 1)
            Dim v4 As New Vector(dms + 1)
            Dim xv4 As New Vector(dms + 1)
            Dim va4 As New Vector(dms + 1)
            ik(k, i) = mp(i).v1 * dt * CNST_C
            mp(i).x1 = mp(i).x + (mp(i).w + ik(3, i)) / 6
            'v3 = a(x3,v3)*dt
            Dim tmp As New Vector(0)
            If dms = 2 Then
                tmp = VelocityAccl3D(New Vector(3), mp(i).a, dt)
            ElseIf dms = 1 Then
                tmp = VelocityAccl2D(New Vector(2), mp(i).a, dt)
            End If
            For j = 0 To dms
                im(k, i).x(j) = tmp.x(j)
            Next
            xv4 = im(3, i)
            For j = 0 To dms
                x4.x(j) = mp(i).w1.x(j)
                v4.x(j) = mp(i).v.x(j)
            Next

            ' The velocity increment uses the same weights, from w1 and im(3), and VelocityAdd
            ' combines it with the start velocity v instead of adding components.
            If dms = 2 Then
                For j = 0 To dms
                    va4.x(j) = (x4.x(j) + xv4.x(j)) / 6
                Next
                mp(i).v1 = VelocityAdd3D(v4, va4)
            ElseIf dms = 1 Then
                For j = 0 To dms
                    va4.x(j) = (x4.x(j) + xv4.x(j)) / 6
                Next
                mp(i).v1 = VelocityAdd2D(v4, va4)
            End If
        Next

        '更新
        For i = 0 To n
            ' The commit waits until every body has finished its final stage, because each stage
            ' reads mp(i).x and mp(i).v as the start state.
            For j = 0 To dms
                mp(i).x.x(j) = mp(i).x1.x(j)
                mp(i).v.x(j) = mp(i).v1.x(j)
            Next
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Binds the simulation to pmp and dt and sizes every array from them: dms from the length of
    ''' the first body's position, n from the body count. Every pair defaults to the GetA law (ap =
    ''' -1), a zero al and aa equal to minus the affected body's mass. b, c and d start at zero, and
    ''' only swa is turned on.
    ''' </summary>
    Public Sub Init(ByVal pmp As MassPoint(), _
                     ByVal pdt As Double, ByVal cc As Double, ByVal cg As Double)
        mp = pmp
        dt = pdt
        ' A zero cc or cg keeps the current constant instead of setting it to zero.
        If cc <> 0 Then CNST_C = cc
        If cg <> 0 Then CNST_G = cg

        Dim i, j As Integer
        dms = pmp(0).x.x.Length - 1
        n = pmp.Length - 1


        ReDim dx(n, n)
        ReDim nrm(n, n)
        ReDim pow(n, n)

        ReDim ik(3, n)
        ReDim im(3, n)

        ReDim r(n, n)
        ReDim aa(n, n)
        ReDim al(n, n)

        ReDim ap(n, n)
        ReDim b(n)
        ReDim c(n)
        ReDim d(n)
        Dim X_DMS As Integer = pmp(0).x.x.Length
        ' j starts at i, so each pair is set once in both directions, and the diagonal (i, i) is
        ' written twice with the same values.
        For i = 0 To n
            For j = i To n
                dx(i, j) = New Vector(X_DMS)
                nrm(i, j) = New Vector(X_DMS)
                pow(i, j) = 0
                r(i, j) = 0
                aa(i, j) = -mp(i).mass
                al(i, j) = 0
                ap(i, j) = -1
                dx(j, i) = New Vector(X_DMS)
                nrm(j, i) = New Vector(X_DMS)
                pow(j, i) = 0
                r(j, i) = 0
                aa(j, i) = -mp(j).mass
                al(j, i) = 0
                ap(j, i) = -1
            Next
        Next

        For i = 0 To 3
            For j = 0 To n
                ik(i, j) = New Vector(X_DMS)
                im(i, j) = New Vector(X_DMS)
            Next
        Next

        For i = 0 To n
            b(i) = 0
            c(i) = 0
            d(i) = New Vector(X_DMS)
        Next
        swa = True
        swb = False
        swc = False
        swd = False
    End Sub

    ''' <summary>
    ''' Same as the full Init with cc and cg of 0, so the current CNST_C and CNST_G are kept.
    ''' </summary>
    Public Sub Init(ByVal pmp As MassPoint(), _
                    ByVal pdt As Double)
        Init(pmp, pdt, 0, 0)
    End Sub
#Region "関数"
    ''' <summary>
    ''' Builds an eight-byte Double image. Bytes 0 to 5, the low nibble of byte 6 and byte 7 come
    ''' from db, and the high nibble of byte 6 is the low four bits of ee(0). In BitConverter's
    ''' little-endian layout of an IEEE 754 double, that nibble holds the four lowest exponent bits.
    ''' </summary>
    Public Function AndExponent(ByVal db As Byte(), _
                         ByVal ee As Byte()) As Byte()
        Dim b(7) As Byte
        For i As Integer = 0 To 5
            b(i) = db(i)
        Next
        b(6) = CByte(db(6) And CByte(15))
        b(6) = CByte(b(6) Or (ee(0) << 4))
        b(7) = db(7)
        Return b
    End Function

    '２のべき乗を８バイトの配列に変換
    Public Function Exponent2Bytes(ByVal i As Long) As Byte()
        Dim b As Byte()
        b = BitConverter.GetBytes(i)
        Return b
    End Function

    '２のべき乗のバイト配列をLong型に変換
    Public Function Bytes2Exponent(ByVal b As Byte()) As Long
        ' Returns the high nibble of byte 6 as a value from 0 to 15.
        Dim l(7) As Byte
        l(0) = CByte((b(6) And CByte(240)) >> 4)
        Return BitConverter.ToInt64(l, 0)
    End Function

    ''' <summary>
    ''' Same layout as AndExponent, but the 52 low bits come from df and the exponent nibble and
    ''' byte 7 come from db.
    ''' </summary>
    Public Function AndFraction(ByVal db As Byte(), _
                            ByVal df As Byte()) As Byte()
        Dim b(7) As Byte
        For i As Integer = 0 To 5
            b(i) = df(i)
        Next
        b(6) = CByte(df(6) And CByte(15))
        b(6) = CByte(b(6) Or (db(6) And CByte(240)))
        b(7) = db(7)
        Return b
    End Function

    '２のべき乗の小数点以下を８バイトの配列に変換
    Public Function Fraction2Bytes(ByVal i As Long) As Byte()
        Dim b As Byte()
        b = BitConverter.GetBytes(i)
        Return b
    End Function

    '２のべき乗の小数点以下のバイト配列をLong型に変換
    Public Function Bytes2Fraction(ByVal b As Byte()) As Long
        ' Keeps the 52 low bits of a Double image (bytes 0 to 5 plus the low nibble of byte 6) as
        ' a non-negative Long.
        Dim l(7) As Byte
        For i As Integer = 0 To 5
            l(i) = b(i)
        Next
        l(6) = CByte(b(6) And CByte(15))
        l(7) = CByte(0)
        Return BitConverter.ToInt64(l, 0)
    End Function


    ''' <summary>
    ''' Reads eight bytes from index 0 in the same byte order that Double2Bytes produces.
    ''' </summary>
    Public Function Bytes2Double(ByVal b As Byte()) As Double
        Return BitConverter.ToDouble(b, 0)
    End Function

    'Double型からバイト配列に変換
    Public Function Double2Bytes(ByVal d As Double) As Byte()
        Dim b As Byte()
        b = BitConverter.GetBytes(d)
        Return b
    End Function

    '小数点以下n桁で切り上げ
    Public Function DoubleCeil(ByVal d As Double, _
                               ByVal n As Integer) As Double
        ' Adds 2^(n-1) to the 52-bit mantissa of d, so n = 1 raises the magnitude by one unit in
        ' the last place: 1.0 becomes 1.0000000000000002. When the sum carries out of the
        ' mantissa, its low bits wrap and the exponent rises by one. The velocity helpers call it
        ' with n = 1, so a length of exactly 1 compares as greater than 1.
        Dim b As Byte()
        Dim l, mk As Long
        Dim fb As Byte()
        Dim ret As Double
        b = Double2Bytes(d)
        l = Bytes2Fraction(b)
        mk = 1
        For i As Integer = 1 To n - 1
            mk *= 2
        Next
        l += mk
        fb = Fraction2Bytes(l)
        ' Bit 4 of byte 6 is bit 52, so it is set only when the addition carried out of the
        ' mantissa.
        If (fb(6) And CByte(16)) <> 0 Then
            Dim bx As Long = Bytes2Exponent(b)
            bx += 1
            Dim bb As Byte() = Exponent2Bytes(bx)
            b = AndExponent(b, bb)
            ' Past 15 the low nibble wraps to 0 and the carry goes into the exponent bits of byte 7.
            If bx = 16 Then b(7) = CByte(b(7) + 1)
        End If
        b = AndFraction(b, fb)
        ret = Bytes2Double(b)
        Return ret
    End Function

    ''' <summary>
    ''' Returns v + a dt, divided by c when c exceeds 1, where c = (|v| + tanh(|a| dt)) / (|v|
    ''' tanh(|a| dt) + 1). For example, |v| = 0.5 and tanh = 0.5 give c = 0.8, so w is returned
    ''' unscaled. When |v| is above 1, the smaller component is first recomputed from the larger one
    ''' as the square root of 1 minus its square.
    ''' </summary>
    Public Function VelocityAccl2D(ByVal v As Vector, _
                                 ByVal a As Vector, _
                                 ByVal dt As Double) As Vector
        If a.Abs = 0 Then
            Return v
        Else

            If v.Abs > 1 Then '速度の方向が０でない
                If v.x(1) <= v.x(0) Then v.x(1) = Math.Sqrt(1.0 - v.x(0) * v.x(0))
                If v.x(0) < v.x(1) Then v.x(0) = Math.Sqrt(1.0 - v.x(1) * v.x(1))
            End If


            Dim vabs As Double = v.Abs
            Dim aabs As Double = a.Abs
            Dim aatdt As Double = Math.Tanh(aabs * dt)
            Dim c As Double = (vabs + aatdt) / (vabs * aatdt + 1)

            Dim w As Vector = v + a * dt
            If c > 1 Then

                Return w / c
            Else
                Return w
            End If
        End If
    End Function

    ''' <summary>
    ''' Three-coordinate form: when |v| is above 1, each matched branch sets the two non-largest
    ''' components to the square root of (1 minus the largest squared) over 2. The rest matches
    ''' VelocityAccl2D.
    ''' </summary>
    Public Function VelocityAccl3D(ByVal v As Vector, _
                                   ByVal a As Vector, _
                                   ByVal dt As Double) As Vector
        If a.Abs = 0 Then
            Return v
        Else
            If v.Abs > 1 Then '速度の方向が０でない
                If v.x(1) <= v.x(0) And v.x(2) <= v.x(0) Then
                    v.x(1) = Math.Sqrt((1.0 - v.x(0) * v.x(0)) / 2)
                    v.x(2) = Math.Sqrt((1.0 - v.x(0) * v.x(0)) / 2)
                End If
                If v.x(2) <= v.x(1) And v.x(0) < v.x(1) Then
                    v.x(2) = Math.Sqrt((1.0 - v.x(1) * v.x(1)) / 2)
                    v.x(0) = Math.Sqrt((1.0 - v.x(1) * v.x(1)) / 2)
                End If
                If v.x(0) < v.x(2) And v.x(1) < v.x(2) Then
                    v.x(0) = Math.Sqrt((1.0 - v.x(2) * v.x(2)) / 2)
                    v.x(1) = Math.Sqrt((1.0 - v.x(2) * v.x(2)) / 2)
                End If


            End If
            Dim vabs As Double = v.Abs
            Dim aabs As Double = a.Abs
            Dim aatdt As Double = Math.Tanh(aabs * dt)
            Dim c As Double = (vabs + aatdt) / (vabs * aatdt + 1)

            Dim w As Vector = v + a * dt
            If c > 1 Then

                Return w / c
            Else
                Return w
            End If
        End If
    End Function

    ''' <summary>
    ''' Combines start velocity v0 with increment v1 by relativistic velocity addition, with the
    ''' limit speed taken as 1. When either vector is zero, the other is returned, divided by its
    ''' rounded-up length if that exceeds 1. Otherwise the increment is rotated by th about crs,
    ''' added to speed bb, rotated back, and rescaled when its rounded-up length exceeds 1.
    ''' </summary>
    Public Function VelocityAdd2D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim tmp As New Vector(v0.x.Length)
        Dim tt As Double = v1.Abs
        tt = DoubleCeil(tt, 1)
        If v0.Abs = 0 Then
            If tt > 1 Then
                For i As Integer = 0 To v0.x.Length - 1
                    tmp.x(i) = v1.x(i) / tt
                Next
            Else
                tmp = v1
            End If
            Return tmp

        Else
            tt = v0.Abs
            tt = DoubleCeil(tt, 1)
            If v1.Abs = 0 Then
                If tt > 1 Then
                    For i As Integer = 0 To v0.x.Length - 1
                        tmp.x(i) = v0.x(i) / tt
                    Next
                Else
                    tmp = v0
                End If
                Return tmp
            Else
                ' Work vectors have three components so that Cross and RotAxis work for 2D input
                ' too. After the copy loop, i equals v0's length (2 in 2D), so the lines below
                ' zero the third component.
                Dim tmp2 As New Vector(3)
                Dim bb As Double = v0.Abs
                Dim a1 As New Vector(3)
                Dim a0 As New Vector(3)
                Dim i As Integer
                For i = 0 To v0.x.Length - 1
                    a1.x(i) = v1.x(i)
                    a0.x(i) = v0.x(i)
                Next
                a1.x(i) = 0
                a0.x(i) = 0
                Dim ev As Vector = tmp2.UnitVec(0)
                Dim th As Double
                Dim crs As Vector = a0.Cross(ev)
                th = a0.Theta(ev)
                ' When Theta of v0 gives NaN, the angle of a1 is tried, and then 0.
                If Double.IsNaN(th) Then
                    th = a1.Theta(ev)
                    If Double.IsNaN(th) Then
                        th = 0
                    Else
                        a0 = a1.RotAxis(crs, th)
                    End If
                Else
                    a0 = a0.RotAxis(crs, th)
                End If

                a1 = a1.RotAxis(crs, th)
                ' A product of exactly -1 would zero the denominator below, so a1.x(0) is replaced
                ' by a value just above -1.
                If a1.x(0) * bb = -1 Then a1.x(0) = -0.9999999999999999
                ' The parallel part is (u + bb) / (u bb + 1) and the other parts are scaled by
                ' sqrt(1 - bb²) / (u bb + 1), where u is a1.x(0). For example, bb = 0.5 with a
                ' rotated a1 of (0.5, 0, 0) gives 1 / 1.25 = 0.8 on axis 0.
                tmp2.x(0) = (a1.x(0) + bb) / (a1.x(0) * bb + 1)
                tmp2.x(1) = (a1.x(1) / (a1.x(0) * bb + 1)) * Math.Sqrt(1 - bb * bb)
                tmp2.x(2) = (a1.x(2) / (a1.x(0) * bb + 1)) * Math.Sqrt(1 - bb * bb)
                tmp2 = tmp2.RotAxis(crs, -th)
                tt = tmp2.Abs

                ' The length is rounded up first, so a result of exactly 1 is also divided and
                ' ends just below 1.
                tt = DoubleCeil(tt, 1)
                If tt > 1 Then
                    For i = 0 To v0.x.Length - 1
                        tmp.x(i) = tmp2.x(i) / tt
                    Next
                Else
                    For i = 0 To v0.x.Length - 1
                        tmp.x(i) = tmp2.x(i)
                    Next
                End If
            End If
            Return tmp
        End If
    End Function

    ''' <summary>
    ''' Same combination as VelocityAdd2D, but the copy loop fills all three components directly.
    ''' </summary>
    Public Function VelocityAdd3D(ByVal v0 As Vector, ByVal v1 As Vector) As Vector
        Dim tmp As New Vector(v0.x.Length)
        Dim tt As Double = v1.Abs
        tt = DoubleCeil(tt, 1)
        If v0.Abs = 0 Then
            If tt > 1 Then
                For i As Integer = 0 To v0.x.Length - 1
                    tmp.x(i) = v1.x(i) / tt
                Next
            Else
                tmp = v1
            End If
            Return tmp

        Else
            tt = v0.Abs
            tt = DoubleCeil(tt, 1)
            If v1.Abs = 0 Then
                If tt > 1 Then
                    For i As Integer = 0 To v0.x.Length - 1
                        tmp.x(i) = v0.x(i) / tt
                    Next
                Else
                    tmp = v0
                End If
                Return tmp
            Else
                Dim tmp2 As New Vector(3)
                Dim bb As Double = v0.Abs
                Dim a1 As New Vector(3)
                Dim a0 As New Vector(3)
                For i As Integer = 0 To v0.x.Length - 1
                    a1.x(i) = v1.x(i)
                    a0.x(i) = v0.x(i)
                Next
                Dim ev As Vector = tmp2.UnitVec(0)
                Dim th As Double
                Dim crs As Vector = a0.Cross(ev)
                th = a0.Theta(ev)
                If Double.IsNaN(th) Then
                    th = a1.Theta(ev)
                    If Double.IsNaN(th) Then
                        th = 0
                    Else
                        a0 = a1.RotAxis(crs, th)
                    End If
                Else
                    a0 = a0.RotAxis(crs, th)
                End If

                a1 = a1.RotAxis(crs, th)
                tmp2.x(0) = (a1.x(0) + bb) / (a1.x(0) * bb + 1)
                tmp2.x(1) = (a1.x(1) / (a1.x(0) * bb + 1)) * Math.Sqrt(1 - bb * bb)
                tmp2.x(2) = (a1.x(2) / (a1.x(0) * bb + 1)) * Math.Sqrt(1 - bb * bb)
                tmp2 = tmp2.RotAxis(crs, -th)
                tt = tmp2.Abs

                tt = DoubleCeil(tt, 1)
                If tt > 1 Then
                    For i As Integer = 0 To v0.x.Length - 1
                        tmp.x(i) = tmp2.x(i) / tt
                    Next
                Else
                    For i As Integer = 0 To v0.x.Length - 1
                        tmp.x(i) = tmp2.x(i)
                    Next
                End If
            End If
            Return tmp
        End If

    End Function

    ''' <summary>
    ''' Returns 2 G M / c², using the passed constants rather than CNST_G and CNST_C.
    ''' </summary>
    Public Function GetSRadius(ByVal mass As Double, _
                               ByVal cc As Double, _
                               ByVal cg As Double) As Double
        Return 2.0 * cg * mass / (cc * cc)
    End Function

    ''' <summary>
    ''' Returns 3 v²; GetA multiplies the acceleration by 1 plus this, so v = 0.1 adds 3 percent.
    ''' </summary>
    Public Function ToSchwartz(ByVal v As Double) As Double
        Return 3 * v * v
    End Function

    ''' <summary>
    ''' Acceleration from mass m at distance r, divided by CNST_C to match velocities kept in units
    ''' of CNST_C. At or beyond radius mr it is G m / r². Inside mr, the denominator stays mr² and
    ''' the factor r / mr grows linearly from the center: for mr = 2 and r = 1 it is G m / 4 times
    ''' 0.5. Zero distance, a negative result or NaN give 0.
    ''' </summary>
    Public Function GetA(ByVal r As Double, ByVal m As Double, ByVal mr As Double, ByVal v As Double) As Double
        If r = 0 Then Return 0
        Dim c As Double = 1

        If mr <= r Then
            mr = r
        Else
            c = r / mr
        End If
        Dim a As Double = CNST_G * (m / mr / mr) * c
        a = a * (1 + ToSchwartz(v))
        If a < 0 Or Double.IsNaN(a) Then Return 0
        Return a / CNST_C
    End Function
#End Region
End Class

''' <summary>
''' Data for one sphere: center v (four components), radius r, outline color vcol, fill color tcol
''' and a Material. The constructor and Clone copy v and mtr through their Clone methods.
''' </summary>
Public Class SphereData
    Implements System.ICloneable
#Region "コンストラクタ"
    Public v As New Vector(4)
    Public r As Double = 0
    Public vcol As System.Drawing.Color = Color.White
    Public tcol As System.Drawing.Color = Color.Black
    Public mtr As New Material
#End Region
    'コンストラクタ---------------------------------------------------
    Public Sub New()
    End Sub
    Public Sub New(ByVal pv As Vector, _
            ByVal pr As Double, _
            ByVal pvc As System.Drawing.Color, _
            ByVal ptc As System.Drawing.Color, _
            ByVal pm As Material)
        v = DirectCast(pv.Clone, Vector)
        r = pr
        vcol = pvc
        tcol = ptc
        mtr = DirectCast(pm.Clone, Material)
    End Sub


    'クローンを作る---------------------------------------------------
    Public Function Clone() As Object _
    Implements System.ICloneable.Clone
        Dim p As New SphereData

        p.v = DirectCast(v.Clone, Vector)
        p.r = r
        p.vcol = vcol
        p.tcol = tcol
        p.mtr = DirectCast(mtr.Clone, Material)
        Return p
    End Function
End Class

''' <summary>
''' Pairs a SphereData with a Local transform and a projection: Frs when BInf is False, or an
''' Infinity built from Range and Base when it is True. Constructors that take a Frustum set BInf to
''' False, and the others keep the default True with no Frustum.
''' </summary>
Public Class Sphere
    Implements IComparable
    Implements ICloneable
#Region "コンストラクタ"
    'ローカル座標系の情報
    Public Local As New Local
    '球の情報
    Public v As SphereData
    Public Range As Double = 1.0
    Public Base As Double = 2.0
    Public Label As New Label
    Public BInf As Boolean = True
    Public Frs As Frustum

#End Region
    'クローンを作る---------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy takes BInf and a copy of Frs, so it renders through the same projection.
        Dim p As New Sphere(DirectCast(Me.Local.Clone, Local), DirectCast(v.Clone, SphereData), Range, Base, DirectCast(Me.Label.Clone, Label))
        p.BInf = BInf
        If Frs IsNot Nothing Then p.Frs = DirectCast(Frs.Clone, Frustum)
        Return p
    End Function

    ''' <summary>
    ''' Compares only Base: equal Base gives 0, and a different Base or a non-Sphere argument gives
    ''' 1, never -1. Equals and = are therefore true exactly when Base matches.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer _
    Implements IComparable.CompareTo
        Dim retval As Integer = 0

        Dim p1 As Sphere = Me
        Dim p2 As Sphere = TryCast(obj, Sphere)
        If p2 Is Nothing Then Return 1

        If p1.Base <> p2.Base Then retval = retval Or 1

        Return retval
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim retval As Integer = CompareTo(obj)
        If retval = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Operator =(ByVal lh As Sphere, ByVal rh As Sphere) As Boolean
        Dim retval As Integer = lh.CompareTo(rh)
        If retval = 0 Then
            Return True
        Else
            Return False
        End If
    End Operator
    Public Shared Operator <>(ByVal lh As Sphere, ByVal rh As Sphere) As Boolean
        Return Not (lh = rh)
    End Operator

#Region "コンストラクタ"
    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal fr As Frustum)
        Me.Local = DirectCast(lcl.Clone, Local)
        v = DirectCast(pv.Clone, SphereData)
        BInf = False
        Frs = DirectCast(fr.Clone, Frustum)
    End Sub
    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal fr As Frustum, ByVal lbl As Label)
        Me.Local = DirectCast(lcl.Clone, Local)
        Me.Label = DirectCast(lbl.Clone, Label)
        v = DirectCast(pv.Clone, SphereData)
        BInf = False
        Frs = DirectCast(fr.Clone, Frustum)
    End Sub
    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData)
        Me.Local = DirectCast(lcl.Clone, Local)
        v = DirectCast(pv.Clone, SphereData)
    End Sub
    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal rg As Double, ByVal bs As Double)
        Me.Local = DirectCast(lcl.Clone, Local)
        v = DirectCast(pv.Clone, SphereData)
        Range = rg
        Base = bs
    End Sub
    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal lbl As Label)
        Me.Local = DirectCast(lcl.Clone, Local)
        Me.Label = DirectCast(lbl.Clone, Label)
        v = DirectCast(pv.Clone, SphereData)
    End Sub

    Public Sub New(ByVal lcl As Local, ByVal pv As SphereData, ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label)
        Me.Local = DirectCast(lcl.Clone, Local)
        Me.Label = DirectCast(lbl.Clone, Label)
        v = DirectCast(pv.Clone, SphereData)
        Range = rg
        Base = bs
    End Sub
#End Region
#Region "描画"
    ''' <summary>
    ''' Draws the sphere as an ellipse in a w by h area offset by l and t. The center goes through
    ''' the inverted camera matrix (or identity when Local.bcmr is set) and the local matrix, and r
    ''' is subtracted from and added to components 1 and 2 to give two corners. After projection
    ''' those corners bound the rectangle. Nothing is drawn when component 3 of the first corner is
    ''' below r, and the fill uses tcol only when b is True and tcol is not black.
    ''' </summary>
    Public Sub Render(ByVal cmr As Local, _
                      ByVal gPic As Graphics, _
                      ByVal w As Integer, _
                      ByVal h As Integer, _
                      ByVal l As Integer, _
                      ByVal t As Integer, _
                      ByVal b As Boolean)

        Dim inf As New Infinity(Range, Base)
        Dim det As Double
        Dim allmat As New Matrix(4)
        If Me.Local.bcmr Then
            'カメラが基点座標系にある
            allmat = allmat.UnitMat
        Else
            allmat = cmr.Mat
            allmat = allmat.InverseMat(det)
        End If
        allmat *= Me.Local.Mat
        allmat = allmat.Homogeneous

        Dim tmp As Vector = DirectCast(v.v.Clone, Vector)
        tmp = allmat * tmp
        tmp.x(1) -= v.r
        tmp.x(2) -= v.r
        tmp = tmp.Homogeneous

        Dim tmp2 As Vector = DirectCast(v.v.Clone, Vector)

        tmp2 = allmat * tmp2
        tmp2.x(1) += v.r
        tmp2.x(2) += v.r
        tmp2 = tmp2.Homogeneous

        Dim sa As Vector ' 画面左
        Dim sa2 As Vector ' 画面右
        ' In the Frustum path, Frs.ab is taken and components 1 and 2 are divided by component 3
        ' with a sign change. Component 3 is then replaced by the view-space value and component 0
        ' is set to 1.
        If BInf Then
            sa = inf.FrustumInf(tmp)
            sa2 = inf.FrustumInf(tmp2)
        Else
            sa = Frs.ab(tmp)
            sa2 = Frs.ab(tmp2)
            sa.x(0) = 1
            sa.x(1) = -sa.x(1) / sa.x(3)

            sa.x(2) = -sa.x(2) / sa.x(3)
            sa.x(3) = tmp.x(3)

            sa2.x(0) = 1
            sa2.x(1) = -sa2.x(1) / sa2.x(3)

            sa2.x(2) = -sa2.x(2) / sa2.x(3)
            sa2.x(3) = tmp2.x(3)
        End If

        If v.r <= tmp.x(3) Then    '視野に入っていたら描く


            Dim p As New Pen(v.vcol)

            ' Projected coordinates are scaled by half the width and height, then shifted by l and
            ' t. y is negated because screen y grows downward, so the top edge comes from sa2.
            Dim sx As Integer = CInt(sa.x(1) * (w / 2)) + l
            Dim sy As Integer = CInt(-sa2.x(2) * (h / 2)) + t
            Dim sdx As Integer = Math.Abs(CInt(sa2.x(1) * (w / 2)) + l - sx)
            Dim sdy As Integer = Math.Abs(CInt(-sa.x(2) * (h / 2)) + t - sy)
            Dim sr As New Rectangle(sx, sy, sdx, sdy)
            If v.tcol <> Color.Black And b Then
                Dim sb As New SolidBrush(v.tcol)
                gPic.FillEllipse(sb, sr)
                sb.Dispose()
            End If

            gPic.DrawEllipse(p, sr)
            p.Dispose()

        End If
    End Sub
#End Region
End Class
End Namespace
