' Holds one body's mass, r, position x, v, va and further vectors (x0, x1, v1, v2, vn, w, w1, a),
' all created with one length. Clone copies every field. CompareTo reports each of the thirteen
' fields that differs as its own bit, and Equals and the operators reduce that to equal or not.
Namespace Gravity
Public Class MassPoint
	Implements IComparable, ICloneable

	Public mass As Double = 0.0R
	Public r As Double = 0.0R
	Public x As Vector		'[ワールド]
	Public v As Vector		'[ベクトル]
	Public va As Double = 0.0R	'[角速度]
	Public x0 As Vector
	Public x1 As Vector
	Public v1 As Vector
	Public v2 As Vector
	Public vn As Vector
	Public w As Vector
	Public w1 As Vector
	Public a As Vector

	Public Function Clone() As Object Implements ICloneable.Clone
		' The new point is sized from x, and then every vector field is replaced by a copy of the
		' source's.
		Dim np As New MassPoint(x.x.Length)
		np.mass = mass
		np.r = r
		np.x = x.Clone
		np.v = v.Clone
		np.va = va
		np.x0 = x0.Clone
		np.x1 = x1.Clone
		np.v1 = v1.Clone
		np.v2 = v2.Clone
		np.vn = vn.Clone
		np.w = w.Clone
		np.w1 = w1.Clone
		np.a = a.Clone
		Return np
	End Function

	Public Function CompareTo(ByVal obj As Object) As Integer _
		Implements IComparable.CompareTo
		Dim result As Integer = 0
		Dim lh As MassPoint = Me
		Dim rh As MassPoint = TryCast(obj, MassPoint)
		' Bits follow field order, from &H1 for mass to &H1000 for a; a non-MassPoint argument
		' sets all thirteen (&H1FFF). Vector fields are compared with Vector's own = operator.
		If rh Is Nothing Then Return &H1FFF

		If (lh.mass <> rh.mass) Then result = result Or &H1
		If (lh.r <> rh.r) Then result = result Or &H2
		If Not (lh.x = rh.x) Then result = result Or &H4
		If Not (lh.v = rh.v) Then result = result Or &H8
		If (lh.va <> rh.va) Then result = result Or &H10

		If Not (lh.x0 = rh.x0) Then result = result Or &H20
		If Not (lh.x1 = rh.x1) Then result = result Or &H40
		If Not (lh.v1 = rh.v1) Then result = result Or &H80
		If Not (lh.v2 = rh.v2) Then result = result Or &H100
		If Not (lh.vn = rh.vn) Then result = result Or &H200
		If Not (lh.w = rh.w) Then result = result Or &H400
		If Not (lh.w1 = rh.w1) Then result = result Or &H800
		If Not (lh.a = rh.a) Then result = result Or &H1000

		Return result
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim r As Integer = CompareTo(obj)
		If (r = 0) Then Return True
		Return False
	End Function

	Public Shared Operator =(ByVal lh As MassPoint, ByVal rh As MassPoint) As Boolean
		Dim i As Integer = lh.CompareTo(rh)
		If (i = 0) Then Return True
		Return False
	End Operator

	Public Shared Operator <>(ByVal lh As MassPoint, ByVal rh As MassPoint) As Boolean
		Return Not (lh = rh)
	End Operator

	''' <summary>
	''' Every vector field is allocated with n elements, while mass, r and va keep their 0 defaults.
	''' </summary>
	Public Sub New(ByVal n As Integer)
		x = New Vector(n)
		v = New Vector(n)
		x0 = New Vector(n)
		x1 = New Vector(n)
		v1 = New Vector(n)
		v2 = New Vector(n)
		vn = New Vector(n)
		w = New Vector(n)
		w1 = New Vector(n)
		a = New Vector(n)
	End Sub

	Public Sub New(ByVal px As Vector, ByVal pv As Vector, ByVal pm As Double, ByVal pr As Double)
		mass = pm
		r = pr

		' px and pv are stored as given, not copied, so later changes by the caller show here; the
		' other vectors take px's length.
		x = px
		v = pv
		x0 = New Vector(px.x.Length)
		x1 = New Vector(px.x.Length)
		v1 = New Vector(px.x.Length)
		v2 = New Vector(px.x.Length)
		vn = New Vector(px.x.Length)
		w = New Vector(px.x.Length)
		w1 = New Vector(px.x.Length)
		a = New Vector(px.x.Length)
	End Sub
End Class
End Namespace
