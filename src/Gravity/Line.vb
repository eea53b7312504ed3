' Holds a set of line segments with their own placement and draws them onto a Graphics surface.
' Each constructor deep-copies the placement, the optional label and every segment, and picks the
' projection. Overloads taking a Frustum turn BInf off and keep a copy of it. The rest leave BInf
' True with no frustum, so Render uses an Infinity built from Range and Base. Render composes the
' camera and placement matrices once, then transforms, projects, clips and draws each segment in
' turn.
Namespace Gravity
Public Class Line
	Implements IComparable, ICloneable

	Public Local As New Local
	Public v() As LineData
	Public Range As Double = 1 '[unit]
	Public Base As Double = 2
	Public Label As New Label
	Public Opt As Boolean = False
	Public BInf As Boolean = True
	''' <summary>
	''' Set only by the Frustum constructors or by Clone; Render dereferences it whenever BInf is
	''' False.
	''' </summary>
	Public Frs As Frustum

	Public Function Clone() As Object Implements ICloneable.Clone
		Dim i As Integer
		Dim nv(v.Length - 1) As LineData
		For i = 0 To v.Length - 1
			nv(i) = v(i).Clone()
		Next i
		' The constructor clones Local, Label and every element again and leaves BInf at its
		' default, so BInf and Frs are copied after it.
		Dim l As New Line(Local.Clone, nv, Range, Base, Label.Clone, Opt)
		l.BInf = BInf
		If Frs IsNot Nothing Then l.Frs = Frs.Clone
		Return l
	End Function

	''' <summary>
	''' Returns a bit mask rather than an ordering: 0 when Base matches, bit 0 when it differs or
	''' obj is not a Line. Range, Opt, Label and the segments are not compared, and Equals and both
	''' operators rely on this.
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer _
		 Implements IComparable.CompareTo
		Dim result As Integer = 0
		Dim lh As Line = Me
		Dim rh As Line = TryCast(obj, Line)
		If rh Is Nothing Then Return &H1
		If (lh.Base <> rh.Base) Then result = result Or &H1
		Return result
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim r As Integer = CompareTo(obj)
		If (r = 0) Then Return True
		Return False
	End Function

	Public Shared Operator =(ByVal lh As Line, ByVal rh As Line) As Boolean
		Dim i As Integer = lh.CompareTo(rh)
		If (i = 0) Then Return True
		Return False
	End Operator

	Public Shared Operator <>(ByVal lh As Line, ByVal rh As Line) As Boolean
		Return Not (lh = rh)
	End Operator

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal fr As Frustum)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		' For an empty pv, k is -1 and ReDim gives a zero-length array, so Render draws nothing.
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		BInf = False
		Frs = fr.Clone
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal fr As Frustum, ByVal lbl As Label)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		BInf = False
		Frs = fr.Clone
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal fr As Frustum, ByVal po As Boolean)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Opt = po
		BInf = False
		Frs = fr.Clone
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal fr As Frustum, ByVal lbl As Label, ByVal po As Boolean)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Opt = po
		BInf = False
		Frs = fr.Clone
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal rg As Double, ByVal bs As Double)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Range = rg
		Base = bs
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal lbl As Label)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Range = rg
		Base = bs
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal po As Boolean)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Opt = po
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal rg As Double, ByVal bs As Double, ByVal po As Boolean)
		Local = lcl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Range = rg
		Base = bs
		Opt = po
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal lbl As Label, ByVal po As Boolean)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Opt = po
	End Sub

	Public Sub New(ByVal lcl As Local, ByVal pv() As LineData, ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label, ByVal po As Boolean)
		Local = lcl.Clone
		Label = lbl.Clone

		Dim i As Integer
		Dim k As Integer = pv.Length - 1
		ReDim v(k)
		For i = 0 To k
			v(i) = pv(i).Clone
		Next i

		Range = rg
		Base = bs
		Opt = po
	End Sub

	Public Sub Render(ByVal cmr As Local, ByVal gPic As Drawing.Graphics,
					  ByVal w As Integer, ByVal h As Integer,
					  ByVal l As Integer, ByVal t As Integer,
					  ByVal b As Boolean)
		Dim iny As New Infinity(Range, Base)
		Dim det As Double

		Dim i As Integer
		Dim cam As New Matrix(4)
		' When Local.bcmr is set the camera is ignored and only the segment's own matrix applies.
		' Otherwise a point is moved by Local.Mat and then by the inverted camera matrix.
		If (Local.bcmr = True) Then cam = cam.UnitMat Else cam = cmr.Mat.InverseMat(det)
		cam *= Local.Mat
		cam = cam.Homogeneous

		Dim view As Matrix = cam.Clone
		Dim invT As New Matrix(4)
		invT = view.InverseMat(det).TransposedMat
		invT = invT.Homogeneous

		Dim cpv As Vector
		Dim cpv1 As Vector
		Dim ipv As Vector
		Dim ipv1 As Vector
		For i = 0 To v.Length - 1
			'シーンへの変換
			cpv = cam * v(i).v(0)
			cpv = cpv.Homogeneous
			cpv1 = cam * v(i).v(1)
			cpv1 = cpv1.Homogeneous

			If (BInf = True) Then
				'インフィニティーフィールドへの変換（線分）
				ipv = iny.FrustumInf(cpv)
				ipv1 = iny.FrustumInf(cpv1)
			Else
				'フラスタムへの変換（線分）
				ipv = Frs.ab(cpv)
				ipv1 = Frs.ab(cpv1)
				ipv.x(0) = 1
				ipv.x(1) = -ipv.x(1) / ipv.x(3)
				ipv.x(2) = -ipv.x(2) / ipv.x(3)
				ipv.x(3) = cpv.x(3)
				ipv1.x(0) = 1
				ipv1.x(1) = -ipv1.x(1) / ipv1.x(3)
				ipv1.x(2) = -ipv1.x(2) / ipv1.x(3)
				ipv1.x(3) = cpv1.x(3)
			End If

			'クリッピング（線分）
			If (0 <= cpv.x(3) And 0 <= cpv1.x(3)) Then
				Dim lp As New Pen(v(i).vcol)
				' Normalized coordinates are scaled by half the width and height, offset by l and
				' t, with y flipped. For example, x(1)=0.5, x(2)=0.5, w=200, h=100, l=100, t=50
				' gives (150, 25).
				Dim sp As New Point(CInt(ipv.x(1) * (w / 2)) + l, CInt(-ipv.x(2) * (h / 2)) + t)
				Dim ep As New Point(CInt(ipv1.x(1) * (w / 2)) + l, CInt(-ipv1.x(2) * (h / 2)) + t)
				gPic.DrawLine(lp, sp, ep)
				lp.Dispose()
			End If
		Next i
	End Sub
End Class
End Namespace
