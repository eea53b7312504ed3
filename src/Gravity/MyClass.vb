' Supplies the support types of a gravity simulation: a string wrapper, a growable list whose
' items must be comparable and cloneable, a xorshift random generator, a Planet that turns orbital
' elements into a 3D starting position and velocity, and drawing data (matrix list, material,
' label, triangle). MyQueue copies items in and out through Clone and finds them through Equals,
' so item types define equality as CompareTo returning zero. Planet's full constructor calls
' kepler twice, 15 minutes apart, to get a planar position and a finite-difference velocity, then
' passes both through ecliptic to tilt them into 3D.
Imports System.Math

Namespace Gravity
Public Class MyString
	Implements IComparable, ICloneable

	Public data As String

	Public Sub New()

	End Sub

	Function Clone() As Object Implements ICloneable.Clone
		Dim x As New MyString

		x.data = data

		Return x
	End Function

	''' <summary>
	''' Returns 0 when both data strings compare equal and 1 otherwise, never negative, so it
	''' signals equality rather than order. A null argument gives 1, and any other argument must be
	''' a MyString, since it is cloned through late binding.
	''' </summary>
	Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
		Dim n As Integer = 0

		If obj Is Nothing Then Return 1
		Dim l As MyString = Clone()
		Dim r As MyString = obj.Clone()

		If Not (l.data.CompareTo(r.data) = 0) Then
			n = n Or 1
		End If

		Return n
	End Function

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim n As Integer = CompareTo(obj)

		If n = 0 Then
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Both operators call CompareTo on the left operand, so lh must not be Nothing.
	''' </summary>
	Public Shared Operator =(lh As MyString, rh As MyString) As Boolean
		Dim n As Integer = lh.CompareTo(rh)
		If n = 0 Then
			Return True
		End If

		Return False
	End Operator

	Public Shared Operator <>(lh As MyString, rh As MyString) As Boolean
		Return Not lh = rh
	End Operator

End Class

''' <summary>
''' Items live in buf, which grows or shrinks by one slot with each add or remove through ReDim
''' Preserve. Items are stored and returned as clones.
''' </summary>
Public Class MyQueue(Of T As {IComparable, ICloneable})
	Implements ICloneable

	Public buf() As T
	Public Count As Integer = 0

	''' <summary>
	''' Appends a clone only if no stored item Equals pnt, so duplicates are dropped silently.
	''' Example: with A and B stored, adding an item equal to B leaves Count at 2.
	''' </summary>
	Public Sub XEnqueue(ByVal pnt As T)		'cacaoの配列は対象物が重なっちゃうんだよね
		Dim index As Integer

		If Count = 0 Then
			index = Count

			ReDim Preserve buf(index)

			buf(index) = pnt.Clone()

			Count += 1
		Else
			Dim e As Integer = 0

			For i As Integer = 0 To Count - 1
				If pnt.Equals(buf(i)) Then
					e = 1
					Exit For
				End If
			Next

			If e = 0 Then
				index = Count

				ReDim Preserve buf(index)

				buf(index) = pnt.Clone()

				Count += 1
			End If
		End If

	End Sub

	Public Sub Enqueue(ByVal pnt As T)
		Dim index As Integer

		index = Count

		ReDim Preserve buf(index)

		buf(index) = pnt.Clone()

		Count += 1
	End Sub

	''' <summary>
	''' Removes and returns the last item, so the order is last in, first out. Count must be above
	''' zero. With Count 1, buf becomes an empty array (upper bound -1).
	''' </summary>
	Public Function Dequeue() As T
		Dim ret As T
		Dim index As Integer

		index = Count - 1

		ret = buf(index).Clone()

		ReDim Preserve buf(index - 1)
		Count = index

		Return ret
	End Function

	Public Sub Clear()
		' Leaves one unused slot while Count is 0; the next Enqueue overwrites it.
		ReDim buf(0)
		Count = 0
	End Sub

	''' <summary>
	''' Shifts later items one slot left and drops the last slot. An index outside 0 to Count-1 does
	''' nothing, including the -1 that IndexOf returns for a missing item.
	''' </summary>
	Public Sub Remove(ByVal a As Integer)
		If 0 <= a And a < Count Then
			For i As Integer = a To Count - 2
				buf(i) = buf(i + 1).Clone()
			Next

			ReDim Preserve buf(Count - 2)

			Count -= 1
		End If
	End Sub

	Public Sub Remove(ByVal a As T)
		Remove(IndexOf(a))
	End Sub

	''' <summary>
	''' b must lie in 0 to Count. Example: items A B C with Insert(X, 1) give A X B C.
	''' </summary>
	Public Sub Insert(ByVal a As T, ByVal b As Integer)
		Dim index As Integer = Count
		ReDim Preserve buf(index)

		For i As Integer = index - 1 To b Step -1
			buf(i + 1) = buf(i).Clone()
		Next

		buf(b) = a.Clone()
		Count += 1
	End Sub

	''' <summary>
	''' Returns, boxed as Object, the first index whose item Equals a, or -1 when there is no match
	''' or the list is empty.
	''' </summary>
	Public Function IndexOf(ByVal a As T)
		Dim ret As Object = -1
		Dim i As Integer
		Dim judge As Integer = 0

		If 0 < Count Then
			Dim cp As T
			For i = 0 To Count - 1
				cp = buf(i).Clone()
				If a.Equals(cp) Then
					judge = 1
					Exit For
				End If
			Next

			If judge Then
				ret = i
			End If
		End If

		Return ret
	End Function

	''' <summary>
	''' Array.Clone is shallow, so the copy holds the same item objects. Copying an empty list
	''' leaves the new buf as Nothing.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		Dim result As New MyQueue(Of T)

		If 0 < Count Then
			result.buf = buf.Clone()
		End If
		result.Count = Count

		Return result
	End Function
End Class

Public Class MyRandom

	''' <summary>
	''' Four-word xorshift state with fixed starting values; each xorsRand call shifts the words
	''' down and mixes in a new w.
	''' </summary>
	Private xors As Integer = 123456789
	Private y As Integer = 362436069
	Private z As Integer = 521288629
	Private w As Integer = 88675123

	Public Sub New()	'生成時にz初期化処理
		xorsSRand()
	End Sub

	''' <summary>
	''' Advances the state r.Next + 1 times, a count drawn from System.Random, so each instance
	''' starts at a different point of the same sequence.
	''' </summary>
	Public Sub xorsSRand()		'z初期化処理
		Dim r As New Random
		Dim n As Integer = r.Next
		For i As Integer = 0 To n
			xorsRand()
		Next
	End Sub

	Public Function xorsRand() As Integer	'通常のrandはこのスパンでキャッシュしてしまうs
		' The shifts act on signed Integers, so >> copies the sign bit and the returned w may be
		' negative.
		Dim t As Integer = xors Xor (xors << 11)

		xors = y
		y = z
		z = w
		w = (w Xor (w >> 19)) Xor (t Xor (t >> 8))

		Return w
	End Function

	Public Function XORSRandom(ByVal nmin As Integer, ByVal nmax As Integer) As Integer	'独自の乱数処理
		' user lies strictly between -1 and 1, because Mod keeps the sign of the random value.
		Dim user As Double = (xorsRand() Mod Int32.MaxValue) / Int32.MaxValue
		Dim ret As Integer

		' Reversed bounds are swapped, so XORSRandom(6, 1) covers the same range as XORSRandom(1,
		' 6).
		If nmax < nmin Then
			Dim tmp As Integer

			tmp = nmax
			nmax = nmin
			nmin = tmp
		End If

		' The magnitude of user, below 1, picks the offset from nmin, so ret lies in nmin to nmax.
		ret = CInt(Int(Math.Abs(user) * (CDbl(nmax) - nmin + 1))) + nmin

		Return ret
	End Function

	Public Function DoubleXORSRandom() As Double
		' m lies in (-1, 1), and L adds a term below 2^-31 in magnitude, so the result can be
		' negative.
		Dim m As Double = (xorsRand() Mod Int32.MaxValue) / Int32.MaxValue
		Dim L As Double = (xorsRand() Mod Int32.MaxValue) / (2147483648.0 * 2147483648.0)

		Return CDbl(m + L)
	End Function
End Class

Public Class Planet
	Implements IComparable, ICloneable

	Public m_pno As Integer
	Public m_dat0 As Date
	Public m_a As Double
	Public m_e As Double		'離心率(公転率?)
	Public m_l0 As Double
	Public m_nperday As Double
	Public m_ra As Double
	Public m_rb As Double
	Public m_t As Double
	Public m_s As Double
	Public m_i As Double
	Public m_w As Double
	Public m_mv As Double
	Public CNST_C As Double
	Public m_m As Double
	Public m_r As Double
	Public x0 As Vector
	Public v0 As Vector

	Function Clone() As Object Implements ICloneable.Clone
		Dim x As New Planet

		x.m_pno = m_pno
		x.m_dat0 = m_dat0
		x.m_a = m_a
		x.m_e = m_e
		x.m_l0 = m_l0

		x.m_nperday = m_nperday
		x.m_ra = m_ra
		x.m_rb = m_rb
		x.m_t = m_t
		x.m_s = m_s

		x.m_i = m_i
		x.m_w = m_w
		x.m_mv = m_mv
		x.CNST_C = CNST_C

		x.m_m = m_m
		x.m_r = m_r

		x.x0 = x0.Clone()
		x.v0 = v0.Clone()

		Return x
	End Function

	''' <summary>
	''' Returns a bit mask with one bit for each field that differs, from 1 for m_pno up to 65536
	''' for v0, so 0 means equal. m_mv is not compared. A non-Planet gives &amp;H1FFFF, all 17 bits.
	''' Example: planets differing only in m_a and m_e give 4 Or 8 = 12.
	''' </summary>
	Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
		Dim n As Integer = 0

		Dim l As Planet = Me
		Dim r As Planet = TryCast(obj, Planet)
		If r Is Nothing Then Return &H1FFFF

		If Not (l.m_pno = r.m_pno) Then
			n = n Or 1
		End If

		If Not (Date.Compare(l.m_dat0, r.m_dat0) = 0) Then
			n = n Or 2
		End If

		If Not (l.m_a = r.m_a) Then
			n = n Or 4
		End If

		If Not (l.m_e = r.m_e) Then
			n = n Or 8
		End If

		If Not (l.m_l0 = r.m_l0) Then
			n = n Or 16
		End If

		If Not (l.m_nperday = r.m_nperday) Then
			n = n Or 32
		End If

		If Not (l.m_ra = r.m_ra) Then
			n = n Or 64
		End If

		If Not (l.m_rb = r.m_rb) Then
			n = n Or 128
		End If

		If Not (l.m_t = r.m_t) Then
			n = n Or 256
		End If

		If Not (l.m_s = r.m_s) Then
			n = n Or 512
		End If

		If Not (l.m_i = r.m_i) Then
			n = n Or 1024
		End If

		If Not (l.m_w = r.m_w) Then
			n = n Or 2048
		End If

		If Not (l.CNST_C = r.CNST_C) Then
			n = n Or 4096
		End If

		If Not (l.m_m = r.m_m) Then
			n = n Or 8192
		End If

		If Not (l.m_r = r.m_r) Then
			n = n Or 16384
		End If

		If Not (l.x0 = r.x0) Then
			n = n Or 32768
		End If

		If Not (l.v0 = r.v0) Then
			n = n Or 65536
		End If

		Return n
	End Function

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim n As Integer = CompareTo(obj)

		If n = 0 Then
			Return True
		End If

		Return False
	End Function

	Public Shared Operator =(lh As Planet, rh As Planet) As Boolean
		Dim n As Integer = lh.CompareTo(rh)
		If n = 0 Then
			Return True
		End If

		Return False
	End Operator

	Public Shared Operator <>(lh As Planet, rh As Planet) As Boolean
		Return Not lh = rh
	End Operator

	''' <summary>
	''' All elements stay zero, but x0 and v0 get three components, so Clone and CompareTo can read
	''' them.
	''' </summary>
	Public Sub New()
		x0 = New Vector(3)
		v0 = New Vector(3)
	End Sub

	Public Sub New(ByVal pno As Integer, ByVal nday As Double, ByVal dat0 As Date, ByVal aa As Double, ByVal ae As Double, ByVal al0 As Double, ByVal anperday As Double, ByVal ara As Double, ByVal arb As Double, ByVal at As Double, ByVal aas As Double, ByVal ai As Double, ByVal aw As Double, ByVal am As Double, ByVal ar As Double, ByVal amv As Double, ByVal ac As Double)
		m_pno = pno
		m_dat0 = dat0
		m_a = aa
		m_e = ae
		m_l0 = al0

		m_nperday = anperday
		m_ra = ara
		m_rb = arb
		m_t = at
		m_s = aas

		m_i = ai
		m_w = aw
		m_m = am
		m_r = ar
		m_mv = amv
		CNST_C = ac

		Dim AU As Double = 1.495978707E+11
		Dim RAD As Double = 0.017453292519943
		Dim CNST_V As Double = 29780.0

		' This local shadows the field x0. kepler writes the planar position here, and it is then
		' copied into Me.x0 with z set to 0.
		Dim x0 As New Vector(2)

		Dim theta As Double = kepler(nday, x0)

		Me.x0 = New Vector(3)
		Me.x0.x(0) = x0.x(0)
		Me.x0.x(1) = x0.x(1)
		Me.x0.x(2) = 0

		Dim v0 As New Vector(3)

		Me.v0 = New Vector(3)

		Dim xxt As New Vector(2)
		Const dnt As Double = 900	'15分
		Dim v As Vector

		' Position 15 minutes later (15/60/24 of a day). The difference divided by dnt, 900
		' seconds, gives a per-second velocity, which is then scaled by m_mv / CNST_C.
		kepler(nday + 15.0 / 60.0 / 24.0, xxt)

		v = xxt - x0


		Me.v0.x(0) = CDbl(v.x(0) / dnt / CNST_C * m_mv)
		Me.v0.x(1) = CDbl(v.x(1) / dnt / CNST_C * m_mv)
		Me.v0.x(2) = 0


		Dim xyz As New Vector(3)


		' Rotates the planar position into 3D. A NaN in any component resets the position to the
		' origin.
		ecliptic(Me.x0.x(0), Me.x0.x(1), xyz)

		If Double.IsNaN(xyz.x(0)) Or Double.IsNaN(xyz.x(1)) Or Double.IsNaN(xyz.x(2)) Then

			Me.x0.x(0) = 0
			Me.x0.x(1) = 0
			Me.x0.x(2) = 0

		Else

			Me.x0.x(0) = xyz.x(0)
			Me.x0.x(1) = xyz.x(1)
			Me.x0.x(2) = xyz.x(2)

		End If

		' The velocity is rotated with the same angles into the local v0, then copied to Me.v0, or
		' zeroed on NaN.
		ecliptic(Me.v0.x(0), Me.v0.x(1), v0)

		If Double.IsNaN(v0.x(0)) Or Double.IsNaN(v0.x(1)) Or Double.IsNaN(v0.x(2)) Then

			Me.v0.x(0) = 0
			Me.v0.x(1) = 0
			Me.v0.x(2) = 0

		Else

			Me.v0.x(0) = v0.x(0)
			Me.v0.x(1) = v0.x(1)
			Me.v0.x(2) = v0.x(2)

		End If

	End Sub

	''' <summary>
	''' Returns the true anomaly in radians. xx receives the orbital-plane x and y, scaled by
	''' 1.495978707E+11, metres per astronomical unit. With m_pno 0, or with a mean anomaly still
	''' negative after the shift below, xx is zeroed and 0 is returned.
	''' </summary>
	Public Function kepler(ByVal nday As Double, ByRef xx As Vector) As Double
		'入力中心天体からの日数
		' Input
		' nday : number of day from epoch (+ is after an epoch, - is before an epoch)
		'
		Dim a As Double = 1.495978707E+11
		Dim RAD As Double = 0.017453292519943
		Dim c As Double = 29780.0
		xx = xx.ZeroVec()

		If m_pno = 0 Then
			Return 0
		End If

		Dim l0 As Double = m_l0
		If (nday < 0) Then
			' 360000 degrees is 1000 whole turns, so the angle's sine and cosine do not change.
			' The sum goes to a local, and m_l0 keeps its value.
			l0 += 360000.0
			If m_nperday * nday + l0 < 0.0 Then
				Return 0
			End If

		End If
		' Mean anomaly in degrees, the daily rate m_nperday times nday plus l0. RAD (pi/180)
		' converts it to radians.
		Dim m As Double = m_nperday * nday + l0
		m = m * RAD					'm = (360*n*t/365.2564 + l0)*j0
		Dim m_E0 As Double

		Dim e_2 As Double = m_e * m_e
		Dim e_3 As Double = m_e * m_e * m_e
		Dim e_4 As Double = m_e * m_e * m_e * m_e
		Dim e_5 As Double = m_e * m_e * m_e * m_e * m_e
		Dim e_6 As Double = m_e * m_e * m_e * m_e * m_e * m_e
		Dim e_7 As Double = m_e * m_e * m_e * m_e * m_e * m_e * m_e

		' A series in powers of m_e up to the seventh gives a close first guess for the eccentric
		' anomaly, so the Newton loop needs few steps when m_e is small.
		m_E0 = m + (m_e - 0.125 * e_3 + (1.0 / 192.0) * e_5 - (1.0 / 9216) * e_7) * Math.Sin(m) _
				 + (0.5 * e_2 - 1.0 / 6.0 * e_4 + (1.0 / 48) * e_6) * Math.Sin(2 * m) _
				 + ((3.0 / 8) * e_3 - (27.0 / 128) * e_5 + (243.0 / 5120) * e_7) * Math.Sin(3 * m) _
				 + ((1.0 / 3) * e_4 - (4.0 / 15) * e_6) * Math.Sin(4 * m) _
				 + (125.0 / 384 * e_5 - (3125.0 / 9216) * e_7) * Math.Sin(5 * m) _
				 + ((27.0 / 80) * e_6) * Math.Sin(6 * m) _
				 + ((16807.0 / 46080) * e_7) * Math.Sin(7 * m)

		Dim loop_count As Integer = 0
		Dim dE As Double
		' Newton iteration on Kepler's equation E - m_e sin E = m, stopping once a step is under
		' 1e-7 radians. Example: m_e = 0 gives dE = 0 at once, so E = m.
		Do
			dE = (m - m_E0 + m_e * Math.Sin(m_E0)) / (1 - m_e * Math.Cos(m_E0))
			m_E0 += dE
			If (Math.Abs(dE) < 0.0000001) Then
				Exit Do
			End If
			loop_count += 1
		Loop

		Dim _1me2 As Double = Math.Sqrt(1 - m_e * m_e)
		' Atan only covers -pi/2 to pi/2, so pi is added when cos E - m_e is negative to put the
		' true anomaly in the correct half-plane.
		Dim tan_th As Double = _1me2 * Math.Sin(m_E0) / (Math.Cos(m_E0) - m_e)

		Dim theta As Double = Math.Atan(tan_th)
		If Math.Cos(m_E0) - m_e < 0 Then
			theta += PI
		End If

		Dim theta_deg As Double = theta / RAD

		' Orbit equation. Example: m_e = 0 and m_a = 1 give r = 1, and a true anomaly of 90
		' degrees gives x near 0 and y = 1.495978707E+11.
		Dim r As Double = m_a * (1 - m_e * m_e) / (1 + m_e * Math.Cos(theta))
		Dim x As Double = r * Math.Cos(theta)
		Dim y As Double = r * Math.Sin(theta)

		xx = New Vector(2)
		xx.x(0) = x * a
		xx.x(1) = y * a

		Return theta
	End Function

	''' <summary>
	''' Rotates a point of the orbital plane by m_w about z, tilts it by m_i about x, then rotates
	''' it by m_s about z, all in degrees, and writes the result with the first two components
	''' swapped. It does nothing unless xyz has exactly three components.
	''' </summary>
	Public Sub ecliptic(ByVal x As Double, ByVal y As Double, ByRef xyz As Vector)
		'変換前天体位置の軌道面上の直交座標  ecliptic序
		' Input
		' x : x-axis ecliptic
		' y : y-axis ecliptic
		'
		'変換後天体位置の赤道面(惑星軌道面)上の直交座標
		If Not (xyz.x.Length = 3) Then Exit Sub

		Dim RAD As Double = 0.017453292519943

		Dim rs As Double = m_s * RAD
		Dim ri As Double = m_i * RAD
		Dim rw As Double = m_w * RAD
		Dim xy As New Vector(3)

		xy.x(0) = x * (Math.Cos(rs) * Math.Cos(rw) - Math.Sin(rs) * Math.Cos(ri) * Math.Sin(rw)) - y * (Math.Cos(rs) * Math.Sin(rw) + Math.Sin(rs) * Math.Cos(ri) * Math.Cos(rw))
		xy.x(1) = x * (Math.Sin(rs) * Math.Cos(rw) + Math.Cos(rs) * Math.Cos(ri) * Math.Sin(rw)) - y * (Math.Sin(rs) * Math.Sin(rw) - Math.Cos(rs) * Math.Cos(ri) * Math.Cos(rw))
		xy.x(2) = x * Math.Sin(ri) * Math.Sin(rw) + y * Math.Sin(ri) * Math.Cos(rw)

		xyz.x(0) = xy.x(1)
		xyz.x(1) = xy.x(0)
		xyz.x(2) = xy.x(2)
	End Sub

	Public Function fabs(ByVal x As Double) As Double
		Dim y As Double = x
		If y < 0 Then
			y = -y
		End If

		Return y
	End Function

	''' <summary>
	''' Flips velocity signs by the quadrant of (x, y). x&lt;0 and y&lt;0 negate vy; x&lt;0 and
	''' y&gt;=0 negate both; x&gt;=0 and y&lt;0 change nothing; x&gt;=0 and y&gt;=0 negate vx. A
	''' zero coordinate counts as non-negative.
	''' </summary>
	Public Sub sgnv(ByRef x As Double, ByRef y As Double, ByRef vx As Double, ByRef vy As Double)
		If (x < 0) Then
			If (y < 0) Then 'x<0 && y<0
				vy = -vy
			Else    'x<0 && y>0
				vx = -vx
				vy = -vy
			End If
		Else
			If (y < 0) Then 'x>0 && y<0
			Else 'x>0 && y>0
				vx = -vx
			End If
		End If
	End Sub

End Class

Public Class Local
	Implements ICloneable

	Public lcl As New MyQueue(Of Matrix)
	Public bcmr As Boolean = False

	Public Function Clone() As Object Implements ICloneable.Clone
		Dim x As New Local

		' lcl.Clone is shallow, so both Local objects share the same Matrix objects.
		x.lcl = lcl.Clone()
		x.bcmr = bcmr

		Return x
	End Function

	''' <summary>
	''' Multiplies the 4x4 identity by each stored matrix from first to last. The order matters
	''' because matrix products do not commute. An empty list gives the identity.
	''' </summary>
	Public Function Mat() As Matrix
		Dim i As Integer
		Dim ret As New Matrix(4)

		ret = ret.UnitMat()

		For i = 0 To lcl.Count - 1
			ret *= lcl.buf(i)
		Next

		Return ret
	End Function

End Class

Public Class Material
	Implements ICloneable

	Public ka As Double = 1.0	'マッハ線の幅.大きいほど大きく
	Public kb As Double = 1.0	'マッハ線の強さ 物体と接している面を片側とした場合大きいほど光面的とみなされるので(ka)を大きく設定しないと効果が薄くなる
	Public bl As Boolean = False		'パターン塗りで用いる。Material

	Public Sub New()

	End Sub

	Public Sub New(pka As Double, pkb As Double)
		ka = pka
		kb = pkb
		bl = False
	End Sub

	Public Sub New(pka As Double, pkb As Double, pbl As Boolean)
		ka = pka
		kb = pkb
		bl = pbl
	End Sub

	Public Function Clone() As Object Implements ICloneable.Clone
		Dim x As New Material

		x.ka = ka
		x.kb = kb
		x.bl = bl

		Return x
	End Function
End Class

Public Class Label
	Implements ICloneable

	Public offset As New System.Drawing.Point(0, 0)

	Public str As String = ""

	Public fnt As New System.Drawing.Font("MS UI Gothic", 8)
	Public col As System.Drawing.Color = System.Drawing.Color.White

	Public Sub New()

	End Sub

	''' <summary>
	''' Each constructor that takes a font disposes the default font and keeps a clone of the given
	''' one, so the caller still owns the font it passed.
	''' </summary>
	Public Sub New(pstr As String, pofs As System.Drawing.Point, pcol As System.Drawing.Color, pfnt As System.Drawing.Font)
		offset = pofs
		str = pstr.Clone()
		fnt.Dispose()
		fnt = pfnt.Clone()
		col = pcol
	End Sub

	Public Sub New(pstr As String, pofs As System.Drawing.Point, pcol As System.Drawing.Color)
		offset = pofs
		str = pstr.Clone()
		col = pcol
	End Sub

	Public Sub New(pstr As String, pofs As System.Drawing.Point, pfnt As System.Drawing.Font)
		offset = pofs
		str = pstr.Clone()
		fnt.Dispose()
		fnt = pfnt.Clone()
	End Sub

	Public Sub New(pstr As String, pofs As System.Drawing.Point)
		offset = pofs
		str = pstr.Clone()
	End Sub

	Public Sub New(pstr As String, pcol As System.Drawing.Color, pfnt As System.Drawing.Font)
		str = pstr.Clone()
		fnt.Dispose()
		fnt = pfnt.Clone()
		col = pcol
	End Sub

	Public Sub New(pstr As String, pcol As System.Drawing.Color)
		str = pstr.Clone()
		col = pcol
	End Sub

	Public Sub New(pstr As String, pfnt As System.Drawing.Font)
		str = pstr.Clone()
		fnt.Dispose()
		fnt = pfnt.Clone()
	End Sub

	Public Sub New(pstr As String)
		str = pstr.Clone()
	End Sub

	Public Function Clone() As Object Implements ICloneable.Clone
		Dim x As New Label

		x.offset = offset
		x.str = str.Clone()
		' The copy's default font is disposed and replaced by a clone, so the two labels never
		' share a Font object.
		x.fnt.Dispose()
		x.fnt = fnt.Clone()
		x.col = col

		Return x
	End Function
End Class

Public Class Triangle
	Implements ICloneable

	'ポリゴン法線の向きはなんで決めるか。ははあ、一つのポリゴンの頂点3つの順番を
	'逆さにすれば法線の向きは逆さになるなあ(そりゃそうだ。外積だからなあ。のを利用しても平面にできるだけで法線向きはそのままなんだね。まいっか。

	Public v(2) As Vector
	Public n As Vector
	Public vcol As Color
	Public tcol As Color
	Public mtr As Material

	Public Sub New()
		Dim i As Integer

		For i = 0 To 2
			' Vertices and normal get four components, following the homogeneous coordinates noted
			' at n.
			v(i) = New Vector(4, True)
		Next

		n = New Vector(4, True)	'同次座標系
		vcol = Color.White
		tcol = Color.Black
		mtr = New Material
	End Sub

	''' <summary>
	''' Reads the first three entries of pv, so pv needs at least three. Vertices, normal and
	''' material are cloned; colors are copied as values.
	''' </summary>
	Public Sub New(ByVal pv() As Vector, ByVal pn As Vector, pvc As System.Drawing.Color, ptc As System.Drawing.Color, pm As Material)
		Dim i As Integer

		For i = 0 To 2
			v(i) = pv(i).Clone()
		Next

		n = pn.Clone()

		vcol = pvc
		tcol = ptc
		mtr = pm.Clone()
	End Sub

	''' <summary>
	''' Deep copy, so transforming the copy's vertices or normal leaves the original unchanged.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		Dim x As New Triangle

		For i As Integer = 0 To 2
			x.v(i) = v(i).Clone()
		Next

		x.n = n.Clone()

		x.vcol = vcol
		x.tcol = tcol
		x.mtr = mtr.Clone()

		Return x
	End Function

End Class

End Namespace
