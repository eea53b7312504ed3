' Holds a set of triangles in a local frame and draws them with System.Drawing. Each constructor
' clones its inputs and computes every triangle's face normal from its vertices; four of them also
' invert the triangle material's bl flag, which Light.GetColor reads to choose its light
' direction. Render builds an object-to-camera matrix from the camera and Local, and transforms
' vertices and normals with it. It projects them through an Infinity built from Range and Base, or
' through Frs, optionally culls by normal, then fills and outlines each triangle. BInf selects the
' projection, and the two constructors taking a Frustum set it to False.
Namespace Gravity
Public Class Polygon
    Implements IComparable, ICloneable
    '内部定義

    Public Local As New Local
    ''' <summary>
    ''' Constructors store the result of each input triangle's Clone, not the caller's triangle
    ''' itself.
    ''' </summary>
    Public v() As Triangle

    Public Range As Double = 1
    Public Base As Double = 2
    Public Label As New Label

    ''' <summary>
    ''' True makes Render project through Infinity(Range, Base); False projects through Frs, which
    ''' must then be set.
    ''' </summary>
    Public BInf As Boolean = True
    Public Frs As Frustum

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim q() As Triangle
        ReDim q(v.Length - 1)
        For i As Integer = 0 To v.Length - 1
            q(i) = v(i).Clone
        Next
        ' This overload recomputes every normal from the vertices but does not invert mtr.bl,
        ' unlike the overloads without Range and Base, so the copy keeps each flag as stored. BInf
        ' and Frs are not parameters of it and are copied afterwards; Frs only when present.
        Dim r As New Polygon(Local.Clone, q, Range, Base, Label.Clone)
        r.BInf = BInf
        If Frs IsNot Nothing Then r.Frs = Frs.Clone
        Return r
    End Function

#Region "比較演算子"

    ''' <summary>
    ''' Only Base is compared. The result is a bit mask (bit 0 set means Base differs, 0 means
    ''' equal), not an ordering. Nothing, or an object that is not a Polygon, gives 1.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim f As Integer = 0

        '同じデータかのチェック
        Dim v1 As Polygon = Me
        Dim v2 As Polygon = TryCast(obj, Polygon)
        If v2 Is Nothing Then Return &H1

        If Not v1.Base = v2.Base Then
            f = f Or &H1
        End If

        Return f
    End Function

    ''' <summary>
    ''' Because only Base is compared, polygons with entirely different triangles, Local or Label
    ''' are equal when their Base matches.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim f As Integer = CompareTo(obj)
        If f = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' lh.CompareTo is called directly, so lh must not be Nothing; an rh of Nothing gives False.
    ''' </summary>
    Public Shared Operator =(ByVal lh As Polygon, ByVal rh As Polygon) As Boolean
        Dim f As Integer = lh.CompareTo(rh)
        If f = 0 Then
            Return True
        Else
            Return False
        End If

    End Operator

    Public Shared Operator <>(ByVal lh As Polygon, ByVal rh As Polygon) As Boolean

        Return Not (lh = rh)
    End Operator

#End Region

    ''' <summary>
    ''' Taking a Frustum sets BInf to False, so Render projects with the clone of fr.
    ''' </summary>
    Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal fr As Frustum)
        Local = lcl.Clone

        '定義を複製する
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            ' The normal is (v1 - v0) × (v2 - v0) normalised, so vertex order decides its side;
            ' swapping two vertices reverses it.
            v(i).n = v10.Cross(v21).NormalVec
            ' Inverting the flag switches which of p - light or light - p Light.GetColor uses for
            ' this triangle.
            v(i).mtr.bl = Not v(i).mtr.bl
        Next

        BInf = False
        Frs = fr.Clone
    End Sub

    Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal fr As Frustum, ByVal lbl As Label)
        Local = lcl.Clone

        '定義を複製する
        Label = lbl.Clone
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            v(i).n = v10.Cross(v21).NormalVec
            v(i).mtr.bl = Not v(i).mtr.bl
        Next

        BInf = False
        Frs = fr.Clone
    End Sub

    ''' <summary>
    ''' Without a Frustum, BInf keeps its initial True and Render uses the Infinity projection.
    ''' </summary>
    Sub New(ByVal lcl As Local, ByVal p() As Triangle)
        Local = lcl.Clone

        '定義を複製する
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            v(i).n = v10.Cross(v21).NormalVec
            v(i).mtr.bl = Not v(i).mtr.bl
        Next
    End Sub

    ''' <summary>
    ''' Range and Base feed the Infinity projection in Render, and Base is also the value that
    ''' equality compares. Like the five-argument form below, this overload leaves mtr.bl as given.
    ''' </summary>
    Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal rg As Double, ByVal bs As Double)
        Local = lcl.Clone

        '定義を複製する
        Range = rg
        Base = bs
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            v(i).n = v10.Cross(v21).NormalVec
        Next
    End Sub

    Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal lbl As Label)
        Local = lcl.Clone

        '定義を複製する
        Label = lbl.Clone
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            v(i).n = v10.Cross(v21).NormalVec
            v(i).mtr.bl = Not v(i).mtr.bl
        Next
    End Sub

    ''' <summary>
    ''' Same as the Range and Base overload plus a cloned Label; normals are recomputed and mtr.bl
    ''' is not inverted.
    ''' </summary>
    Sub New(ByVal lcl As Local, ByVal p() As Triangle, ByVal rg As Double, ByVal bs As Double, ByVal lbl As Label)
        Local = lcl.Clone
        Label = lbl.Clone

        '定義を複製する
        Range = rg
        Base = bs
        ReDim v(p.Length - 1)
        For i As Integer = 0 To v.Length - 1
            v(i) = p(i).Clone
        Next

        '面の法線ベクトルの計算
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim v10 As Vector
        Dim v21 As Vector

        For i As Integer = 0 To v.Length - 1
            v0 = v(i).v(0).Clone
            v1 = v(i).v(1).Clone
            v2 = v(i).v(2).Clone

            v10 = v1 - v0
            v21 = v2 - v0

            v(i).n = v10.Cross(v21).NormalVec
        Next
    End Sub

    ''' <summary>
    ''' cmr is the camera placement, w and h the drawing size, l and t the screen point that
    ''' projected (0, 0) maps to. b turns on back-face culling and filling; with b False, every
    ''' triangle in front is only outlined.
    ''' </summary>
    Sub Render(ByVal cmr As Local, ByVal gPic As Drawing.Graphics, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal b As Boolean)
        Dim inf As New Infinity(Range, Base)

        'カメラ座標とオブジェ座標の関係を算出する
        Dim det As Double
        Dim em As New Matrix(4)

        ' With Local.bcmr set the camera matrix is skipped. Otherwise it is inverted, so that
        ' after the multiply by Local.Mat, em maps object coordinates into camera coordinates.
        If Local.bcmr Then
            em = em.UnitMat
        Else
            em = cmr.Mat
            em = em.InverseMat(det)
        End If

        em *= Local.Mat
        em = em.Homogeneous
        'オブジェ座標からカメラ座標へ変換する
        Dim w1 As Matrix = em.Clone

        '逆行列を作る
        Dim emw1 As New Matrix(4)
        ' Normals are transformed by the inverse transpose of em rather than em itself, which
        ' keeps them perpendicular to their faces under non-uniform scaling.
        emw1 = w1.InverseMat(det)
        emw1 = emw1.TransposedMat
        emw1 = emw1.Homogeneous

        '変数宣言
        Dim zv As Vector
        Dim v0 As Vector
        Dim v1 As Vector
        Dim v2 As Vector

        Dim nv As Vector

        Dim pp0 As Vector
        Dim pp1 As Vector
        Dim pp2 As Vector

        '描画ルーチン

        For i As Integer = 0 To v.Length - 1

            'モデル座標系にて法線ベクトルを算出
            nv = emw1 * v(i).n
            nv = nv.Homogeneous

            'カメラ座標系にて法線ベクトルを算出
            zv = em * v(i).n
            zv = zv.Homogeneous

            '頂点座標を算出
            v0 = em * v(i).v(0)
            v0 = v0.Homogeneous

            v1 = em * v(i).v(1)
            v1 = v1.Homogeneous

            v2 = em * v(i).v(2)
            v2 = v2.Homogeneous

            '透視座標系に変換
            If BInf Then
                pp0 = inf.FrustumInf(v0)
                pp1 = inf.FrustumInf(v1)
                pp2 = inf.FrustumInf(v2)
            Else
                pp0 = Frs.ab(v0)
                pp1 = Frs.ab(v1)
                pp2 = Frs.ab(v2)

                ' Components 1 and 2 of Frs.ab's result are divided by its component 3 and negated
                ' to give screen coordinates. Component 0 is set to 1, and component 3 is replaced
                ' by the camera-space component 3 of the vertex.
                pp0.x(0) = 1.0#
                pp0.x(1) = -pp0.x(1) / pp0.x(3)
                pp0.x(2) = -pp0.x(2) / pp0.x(3)
                pp0.x(3) = v0.x(3)

                pp1.x(0) = 1.0#
                pp1.x(1) = -pp1.x(1) / pp1.x(3)
                pp1.x(2) = -pp1.x(2) / pp1.x(3)
                pp1.x(3) = v1.x(3)

                pp2.x(0) = 1.0#
                pp2.x(1) = -pp2.x(1) / pp2.x(3)
                pp2.x(2) = -pp2.x(2) / pp2.x(3)
                pp2.x(3) = v2.x(3)
            End If

            '描画範囲内の場合
            If 0 <= v0.x(3) And 0 <= v1.x(3) And 0 <= v2.x(3) Then
                '法線外対に該当するベクトルを探してくる
                Dim mv As Vector
                ' Reached only when all three camera-space vertices have component 3 ≥ 0. mv is
                ' the vertex whose component 3 is strictly larger than both others; ties fall to
                ' v2, e.g. 5, 5, 3 picks v2. The face is drawn when mv·nv ≤ 0, or always when b is
                ' False.
                If v1.x(3) < v0.x(3) And v2.x(3) < v0.x(3) Then
                    mv = v0.Clone
                ElseIf v2.x(3) < v1.x(3) And v0.x(3) < v1.x(3) Then
                    mv = v1.Clone
                Else
                    mv = v2.Clone
                End If

                '法線が視点方向を向いている場合
                If mv.Dot(nv) <= 0 Or b = False Then
                    Dim pc As New Pen(v(i).vcol)
                    ' Projected coordinates are scaled by half the width and height and offset by
                    ' l and t; y is negated so larger values go up the screen. Example: x(1) =
                    ' 0.5, w = 800, l = 400 gives column 600.
                    Dim gp0 As New Point(CInt(pp0.x(1) * (w / 2.0#)) + l, CInt(-pp0.x(2) * (h / 2.0#)) + t)
                    Dim gp1 As New Point(CInt(pp1.x(1) * (w / 2.0#)) + l, CInt(-pp1.x(2) * (h / 2.0#)) + t)
                    Dim gp2 As New Point(CInt(pp2.x(1) * (w / 2.0#)) + l, CInt(-pp2.x(2) * (h / 2.0#)) + t)

                    Dim gps() As Point = {gp0, gp1, gp2}
                    '本来の色が黒ではない場合、ポリゴンの中を塗りつぶす
                    If Not (v(i).tcol = Color.Black) And b = True Then
                        ' Filling needs a non-black tcol and b True; the outline below uses vcol
                        ' and is drawn either way.
                        Dim sb As New SolidBrush(v(i).tcol)
                        gPic.FillPolygon(sb, gps)
                        sb.Dispose()
                    End If
                    '枠を書く
                    gPic.DrawPolygon(pc, gps)
                    pc.Dispose()
                End If

            End If

        Next

    End Sub

End Class
End Namespace
