' Stores a three-component vector q and provides componentwise scaling, addition and subtraction,
' its length, and conversion to an axis and angle. The Lerp overloads form a weighted sum of q
' values. Axis turns that sum into an axis and an angle twice its length, and Quaternion.RotAxis
' builds the returned Quaternion from them.
Namespace Gravity
Public Class LnQuaternion
	Implements IComparable, ICloneable

	Public q As Vector	'３次元ベクトル、虚部

	Public Function Clone() As Object Implements ICloneable.Clone
		Dim lq As New LnQuaternion
		lq.q = q.Clone
		Return lq
	End Function

	''' <summary>
	''' Bits 0 to 2 flag which components of q differ; a non-LnQuaternion argument sets all three
	''' (&amp;H7).
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer _
		Implements IComparable.CompareTo
		Dim result As Integer = 0
		Dim lh As LnQuaternion = Me
		Dim rh As LnQuaternion = TryCast(obj, LnQuaternion)
		If rh Is Nothing Then Return &H7

		Dim i As Integer
		For i = 0 To 2
			If (lh.q.x(i) <> rh.q.x(i)) Then result = result Or (1 << i)
		Next i

		Return result
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim r As Integer = CompareTo(obj)
		If (r = 0) Then Return True
		Return False
	End Function

	Public Shared Operator =(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As Boolean
		Dim i As Integer = lh.CompareTo(rh)
		If (i = 0) Then Return True
		Return False
	End Operator

	Public Shared Operator <>(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As Boolean
		Return Not (lh = rh)
	End Operator

	Public Sub New()
		q = New Vector(3)
		Dim i As Integer
		For i = 0 To 2
			q.x(i) = 0
		Next i
	End Sub

	Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
		q = New Vector(3)
		q.x(0) = x
		q.x(1) = y
		q.x(2) = z
	End Sub

	Public Sub New(ByVal v As Vector)
		q = New Vector(3)
		q.x(0) = v.x(0)
		q.x(1) = v.x(1)
		q.x(2) = v.x(2)
	End Sub

	'定数倍
	Public Shared Operator *(ByVal lh As LnQuaternion, ByVal rh As Double) As LnQuaternion
		Dim i As Integer
		Dim lq As New LnQuaternion
		For i = 0 To 2
			lq.q.x(i) = lh.q.x(i) * rh
		Next i
		Return lq
	End Operator

	'定数割り
	Public Shared Operator /(ByVal lh As LnQuaternion, ByVal rh As Double) As LnQuaternion
		Dim i As Integer
		Dim lq As New LnQuaternion
		' Dividing by zero returns a zero LnQuaternion instead of dividing.
		If (rh = 0) Then Return lq
		For i = 0 To 2
			lq.q.x(i) = lh.q.x(i) / rh
		Next i
		Return lq
	End Operator

	'加法
	Public Shared Operator +(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As LnQuaternion
		Dim i As Integer
		Dim lq As New LnQuaternion
		For i = 0 To 2
			lq.q.x(i) = lh.q.x(i) + rh.q.x(i)
		Next i
		Return lq
	End Operator

	'減法
	Public Shared Operator -(ByVal lh As LnQuaternion, ByVal rh As LnQuaternion) As LnQuaternion
		Dim i As Integer
		Dim lq As New LnQuaternion
		For i = 0 To 2
			lq.q.x(i) = lh.q.x(i) - rh.q.x(i)
		Next i
		Return lq
	End Operator

	'二乗の絶対値　|q|^2
	Public Function SquareAbs() As Double
		Dim i As Integer
		Dim r As Double = 0
		Dim lq As LnQuaternion = Clone()
		For i = 0 To 2
			r += lq.q.x(i) * lq.q.x(i)
		Next i
		Return r
	End Function

	'絶対値　|q|
	Public Function Abs() As Double
		Dim r As Double = 0
		r = Math.Sqrt(SquareAbs())
		Return r
	End Function

	'回転（ラジアン時）Axis: 回転軸（単位ベクトル）
	Public Function RotAxis(ByVal Axis As Vector, ByVal theta As Double) As LnQuaternion
		Dim lq As New LnQuaternion((Axis * (theta / 2)).ToNormal)
		Return lq
	End Function

	'回転要素取得（ラジアン時）<=Deg*π/180 Deg=Rad*180/π
	Public Sub Axis(ByRef Axis As Vector, ByRef theta As Double)
		Dim i As Integer
		Dim length As Double = Abs()
		theta = 2.0R * length
		Axis = New Vector(4, True)
		If (length = 0) Then
			Axis = Axis.UnitVec(1)
			Return
		End If
		For i = 1 To 3
			Axis.x(i) = q.x(i - 1) / length
		Next i
		Axis = Axis.NormalVec
	End Sub

	'線形補間
	Public Overloads Function Lerp(ByVal d0 As Double, ByVal q() As LnQuaternion, ByVal d() As Double) As Quaternion
		Dim i As Integer
		Dim lq As LnQuaternion = Me * d0
		For i = 0 To q.Length - 1
			lq += q(i) * d(i)
		Next i
		Dim theta As Double
		Dim axis As New Vector(4, True)
		lq.Axis(axis, theta)
		Dim cq As New Quaternion
		cq = cq.RotAxis(axis, theta)
		Return cq
	End Function

	'区間補間
	Public Overloads Function Lerp(ByVal q As LnQuaternion, ByVal t As Double) As Quaternion
		' t=0 gives Me's rotation and t=1 gives q's. For example, Me=(0,0,0), q=(0,0,π/2) and
		' t=0.5 blend to (0,0,π/4), which Axis turns into π/2 about the third axis.
		Dim lq As LnQuaternion = Me * (1 - t) + q * t
		Dim theta As Double
		Dim ax As New Vector(4, True)
		lq.Axis(ax, theta)
		Dim cq As New Quaternion
		cq = cq.RotAxis(ax, theta)
		Return cq
	End Function
End Class
End Namespace
