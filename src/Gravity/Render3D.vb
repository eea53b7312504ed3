' Rasterizes queued lines, polygons and spheres into a locked bitmap with a software depth buffer.
' Render copies the pixels into a byte array and fills ZBuf with -1 as the empty mark. For each
' object it composes the inverse camera transform with the object's own matrix, projects points
' through Infinity or Frs as BInf selects, and draws outlines before fills with per-pixel depth
' tests and shading from lgt. The pixels are then copied back and the bitmap is drawn, and labels
' are painted last for objects whose anchor passed CheckLabel. The LookAtMat functions build
' camera matrices separately, and Render does not call them.
Imports System.Drawing.Imaging

Namespace Gravity
Public Class Render3D

    ''' <summary>
    ''' Depth nudge for outlines: DrawLine stores z - |LineDelta / z1| and the ellipse outline
    ''' stores pz - |LineDelta / pz|. A fill drawn afterwards at the same depth therefore fails its
    ''' strict less-than test, and the outline stays visible. With a depth of 2 the nudge is 0.05;
    ''' with 0.5 it is 0.2, so nearer geometry gets the larger margin.
    ''' </summary>
    Public Const LineDelta = 0.1#

    ''' <summary>
    ''' Render walks each queue through buf(0) to buf(Count - 1), drawing polygons first, then
    ''' spheres, then lines. Because the depth test is strict, whichever is drawn first keeps a
    ''' pixel on equal depths.
    ''' </summary>
    Public Line As New MyQueue(Of Line)
    Public Poly As New MyQueue(Of Polygon)
    Public Sphr As New MyQueue(Of Sphere)

    ''' <summary>
    ''' Depth per viewport pixel, indexed (row, column) from the viewport's top-left corner (sy, sx)
    ''' that the draw methods compute from l, t, w and h. Render resizes it to h + 1 rows by w + 1
    ''' columns and sets every cell to -1, which all depth tests read as empty. Otherwise a pixel is
    ''' written only when its depth is strictly smaller than the stored one.
    ''' </summary>
    Public ZBuf(,) As Double
    ''' <summary>
    ''' Range and Base are only passed to the Infinity objects the draw methods build. Constructors
    ''' that take rg and bs overwrite these defaults before any drawing.
    ''' </summary>
    Public Range As Double = 1.0#
    Public Base As Double = 2.0#
    ' 無限遠を見るため，クリッピングなし

    Public Camera As New Local

    ' Global変換行列からカメラまでの変換行列
    Public CameraMat As New Matrix(4)

    ''' <summary>
    ''' True makes every projection go through Infinity.FrustumInf and InvFrustumInf; False makes
    ''' them use Frs instead. Every constructor that takes a Frustum sets it False. The rest leave
    ''' it True with Frs unset, so BInf must stay True on an instance built without a Frustum.
    ''' </summary>
    Public BInf As Boolean = True
    Public Frs As Frustum
    ''' <summary>
    ''' Render copies lgt.px.Mat into lgt.Mat before drawing whenever px is set, and every shaded
    ''' pixel asks lgt.GetColor for its color.
    ''' </summary>
    Public lgt As New Light

    ''' <summary>
    ''' Leaves all queues empty, BInf True and Frs unset. CameraMat stays as built by New Matrix(4),
    ''' without the UnitMat call the other constructors make.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "public Sub New(Camera, Line,[,Poly][,Sphr][,Light])"
    ''' <summary>
    ''' Constructors in this region store each argument's Clone in its field, reset CameraMat to the
    ''' unit matrix and set BInf False, so all projection goes through the given Frustum. Queues not
    ''' passed stay as the empty field initializers, and lgt stays a default Light. Range and Base
    ''' keep 1 and 2 and are read only by the Infinity objects, whose methods run only when BInf is
    ''' True.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), fr As Frustum)
        Camera = c.Clone
        Line = ln.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    ''' <summary>
    ''' Adds a Light: lgt takes its Clone, replacing the default Light created by the field
    ''' initializer.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    ''' <summary>
    ''' Overloads taking MyQueue(Of Sphere) in the place of MyQueue(Of Polygon) are told apart only
    ''' by the queue's type argument. The argument's declared type therefore picks which field is
    ''' filled.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum)
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    ''' <summary>
    ''' Passing both queues fills Poly and Sphr; Render still draws polygons before spheres whatever
    ''' the argument order.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum)
        Camera = c.Clone
        Poly = p.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum)
        Camera = c.Clone
        Sphr = p.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Sphr = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum)
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal fr As Frustum, ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
        BInf = False
        Frs = fr.Clone
    End Sub
#End Region

#Region "public Sub New(Camera, Line,[,Poly][,Sphr][,Light],[Range,Base])"
    ''' <summary>
    ''' Constructors in this region store clones and reset CameraMat to unit like the ones above,
    ''' but they leave BInf True and Frs unset. Projection therefore always goes through Infinity
    ''' built from Range and Base.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line))
        Camera = c.Clone
        Line = ln.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    ''' <summary>
    ''' rg and bs replace Range and Base; the overloads without them keep 1 and 2.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Line = ln.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon))
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere))
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Sphr = p.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere))
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal ln As MyQueue(Of Line), ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Line = ln.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
    ''' <summary>
    ''' Polygons only: Line stays the empty queue from the field initializer, so Render's line pass
    ''' draws nothing.
    ''' </summary>
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon))
        Camera = c.Clone
        Poly = p.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Poly = p.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere))
        Camera = c.Clone
        Sphr = p.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Sphr = p.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal l As Light)
        Camera = c.Clone
        Sphr = p.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Sphr = p.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere))
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double)
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        Range = rg
        Base = bs
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub

    Public Sub New(ByVal c As Local, ByVal p As MyQueue(Of Polygon), ByVal pp As MyQueue(Of Sphere), ByVal rg As Double, ByVal bs As Double, ByVal l As Light)
        Camera = c.Clone
        Poly = p.Clone
        Sphr = pp.Clone
        Range = rg
        Base = bs
        lgt = l.Clone
        CameraMat = CameraMat.UnitMat
    End Sub
#End Region

#Region "Clipping"
    ' 視点とターゲットと上向きベクトル
    Public Function LookAtMat(ByVal eye As Vector, ByVal lookat As Vector, ByVal up As Vector) As Matrix
        ' Builds an orthonormal basis from the viewing direction and up, inverts it and adds a
        ' translation. The translation is taken from CameraMat, not from eye; eye only helps fix
        ' the direction lookat - eye.
        Dim myMat, InvCameraMat As Matrix
        Dim cameraPos As Vector

        ' Globalでのカメラの位置を取得->データ破壊のため，代入はしない
        InvCameraMat = CameraMat.TransposedMat
        ' Row 0 of the transposed matrix is CameraMat's column 0, so cameraPos holds that column.
        cameraPos = InvCameraMat.x(0).Clone
        cameraPos.bHomo = True

        ' 視点と注視先の直線ベクトル(ner)を求める
        Dim ner As Vector = lookat - eye
        ner = ner.NormalVec

        ' up方向に対して直交する左右ベクトル(far)を求める
        Dim far As Vector = up.Cross(ner)
        far = far.NormalVec

        ' farとnerに対して直交するベクトルを求める
        Dim nup As Vector = ner.Cross(far)
        nup = nup.NormalVec

        Dim tmpMat As New Matrix(4)

        ' up方向に対して直交する逆ベクトルをなす逆行列を求める
        tmpMat = tmpMat.UnitMat

        ' up方向に対して直交する逆ベクトルを求める
        tmpMat.x(1).x(1) = far.x(1)
        tmpMat.x(1).x(2) = far.x(2)
        tmpMat.x(1).x(3) = far.x(3)
        tmpMat.x(2).x(1) = nup.x(1)
        tmpMat.x(2).x(2) = nup.x(2)
        tmpMat.x(2).x(3) = nup.x(3)
        tmpMat.x(3).x(1) = ner.x(1)
        tmpMat.x(3).x(2) = ner.x(2)
        tmpMat.x(3).x(3) = ner.x(3)

        Dim detTmpMat As Double
        ' The 3 by 3 block is orthonormal, so its inverse equals its transpose and the basis
        ' vectors end up in columns 1 to 3. detTmpMat is only handed to InverseMat and is not read
        ' afterwards.
        myMat = tmpMat.InverseMat(detTmpMat)

        ' The translation is written after the inversion so it is not inverted along with the
        ' rotation. Column 0 of rows 1 to 3 takes cameraPos components 1 to 3.
        myMat.x(1).x(0) = cameraPos.x(1)
        myMat.x(2).x(0) = cameraPos.x(2)
        myMat.x(3).x(0) = cameraPos.x(3)

        Return myMat
    End Function

    ''' <summary>
    ''' Aims at one stored object: nb True takes Sphr.buf(ni), False takes Poly.buf(ni), and the
    ''' target is the Pos of that object's Local.Mat. The eye is the Pos of Camera.Mat times
    ''' CameraMat, taken without any inversion.
    ''' </summary>
    Public Function LookAtMat(ByVal ni As Integer, ByVal nb As Boolean) As Matrix
        Dim myMat As New Matrix(4)

        Dim tmpMat As New Matrix(4)

        Dim p As Sphere
        Dim py As Polygon

        If nb Then
            p = Me.Sphr.buf(ni)
            tmpMat = p.Local.Mat
        Else
            py = Me.Poly.buf(ni)
            tmpMat = py.Local.Mat
        End If

        myMat = Me.Camera.Mat

        myMat *= CameraMat

        ' 視点を求める
        Dim eye As Vector = myMat.Pos
        eye = eye.Homogeneous

        ' 注視点を求める
        Dim lookat As Vector = tmpMat.Pos
        lookat = lookat.Homogeneous

        ' 視点と注視先の直線ベクトル(ner)を求める
        Dim ner As Vector = lookat - eye
        ner = ner.NormalVec

        ' up方向を求める
        Dim v1 As New Vector(4, True)
        v1 = v1.UnitVec(1)
        Dim v2 As New Vector(4, True)
        v2 = v2.UnitVec(3)
        Dim up As Vector

        If Not (ner = v1 Or ner = (v1 * -1.0#)) Then
            up = CType(v1.Clone, Vector)
        Else
            up = CType(v2.Clone, Vector)
        End If

        Dim buf As Vector

        ' What is passed on as up is ner × up, a unit vector perpendicular to ner. The
        ' three-argument LookAtMat crosses it with ner again to get its side axis.
        buf = ner.Cross(up)
        buf = buf.Homogeneous.NormalVec

        Return LookAtMat(eye, lookat, buf)
    End Function

    ''' <summary>
    ''' Same construction as the object-targeting overload, except that the target is given directly
    ''' as v.
    ''' </summary>
    Public Function LookAtMat(ByVal v As Vector) As Matrix
        Dim myMat As New Matrix(4)

        myMat = Me.Camera.Mat

        myMat *= CameraMat

        ' 視点を求める
        Dim eye As Vector = myMat.Pos
        eye = eye.Homogeneous

        ' 注視点を求める
        Dim lookat As Vector = CType(v.Clone, Vector)
        lookat = lookat.Homogeneous

        ' 視点と注視先の直線ベクトル(ner)を求める
        Dim ner As Vector = lookat - eye
        ner = ner.NormalVec

        ' up方向を求める
        Dim v1 As New Vector(4, True)
        v1 = v1.UnitVec(1)
        Dim v2 As New Vector(4, True)
        v2 = v2.UnitVec(3)
        Dim up As Vector

        If Not (ner = v1 Or ner = (v1 * -1.0#)) Then
            up = CType(v1.Clone, Vector)
        Else
            up = CType(v2.Clone, Vector)
        End If


        Dim buf As Vector
        buf = ner.Cross(up)
        buf = buf.Homogeneous.NormalVec

        Return LookAtMat(eye, lookat, buf)
    End Function

    ''' <summary>
    ''' Differs from LookAtMat(v) only in where the eye comes from. The camera matrix is inverted
    ''' and multiplied by a translation whose column 0 holds v's components 1 to 3, and the eye is
    ''' the negated Pos of that product.
    ''' </summary>
    Public Function LookAtMat2(ByVal v As Vector) As Matrix
        Dim myMat As New Matrix(4)

        myMat = Me.Camera.Mat

        myMat *= CameraMat

        ' det only receives InverseMat's output and is not read.
        Dim det As Double
        myMat = myMat.InverseMat(det)

        Dim buf As New Matrix(4)
        buf = buf.UnitMat
        buf.x(1).x(0) = v.x(1)
        buf.x(2).x(0) = v.x(2)
        buf.x(3).x(0) = v.x(3)

        myMat *= buf

        ' 視点を求める
        Dim eye As Vector = myMat.Pos * -1.0#
        eye = eye.Homogeneous

        ' 注視点を求める
        Dim lookat As Vector = CType(v.Clone, Vector)
        lookat = lookat.Homogeneous

        ' 視点と注視先の直線ベクトル(ner)を求める
        Dim ner As Vector = lookat - eye
        ner = ner.NormalVec

        ' up方向を求める
        Dim v1 As New Vector(4, True)
        v1 = v1.UnitVec(1)
        Dim v2 As New Vector(4, True)
        v2 = v2.UnitVec(3)
        Dim up As Vector

        If Not (ner = v1 Or ner = (v1 * -1.0#)) Then
            up = CType(v1.Clone, Vector)
        Else
            up = CType(v2.Clone, Vector)
        End If

        Dim buf2 As Vector
        buf2 = ner.Cross(up)
        buf2 = buf2.Homogeneous.NormalVec

        Return LookAtMat(eye, lookat, buf2)
    End Function

    ''' <summary>
    ''' Outcode of p against the box min..max, read only from components 0 and 1. It adds 1 if p is
    ''' below min.x(0), 2 if above max.x(0), 4 if below min.x(1) and 8 if above max.x(1). For min
    ''' (0, 0), max (10, 10) and p (-5, 12) the code is 1 + 8 = 9. Points on the border count as
    ''' inside. LineClipping stores the result as an Edge, so these bits must match the Edge flags
    ''' that LineClippedPoint tests.
    ''' </summary>
    Public Function SeqCode(ByVal p As Vector, ByVal min As Vector, ByVal max As Vector) As Integer
        Dim code As Integer = 0
        If p.x(0) < min.x(0) Then code += 1
        If max.x(0) < p.x(0) Then code += 2
        If p.x(1) < min.x(1) Then code += 4
        If max.x(1) < p.x(1) Then code += 8

        Return code
    End Function

    ''' <summary>
    ''' Finds where the line through p0 and p1 reaches component 0 equal to clipx, from the line
    ''' equation. For p0 (-5, 0), p1 (5, 10) and clipx 0, buf = 10 * 5 / 10 + 0 = 5. If the crossing
    ''' lies outside min..max in component 1, it returns False without touching p; on success it
    ''' writes only components 0 and 1 of p.
    ''' </summary>
    Public Function IntsecX(ByVal p0 As Vector, ByVal p1 As Vector, ByVal clipx As Double, ByVal min As Vector, ByVal max As Vector, ByRef p As Vector) As Boolean
        Dim buf As Double = (p1.x(1) - p0.x(1)) * (clipx - p0.x(0)) / (p1.x(0) - p0.x(0)) + p0.x(1)

        ' When p0 and p1 share component 0, the division yields NaN or Infinity. The value is then
        ' recomputed without the division and without the p0.x(1) term.
        If Double.IsNaN(buf) Or Double.IsInfinity(buf) Then
            buf = (p1.x(1) - p0.x(1)) * (clipx - p0.x(0))
        End If

        If (buf < min.x(1) Or max.x(1) < buf) Then
            Return False
        End If

        p.x(0) = clipx
        p.x(1) = buf
        Return True
    End Function

    ''' <summary>
    ''' Mirror of IntsecX with the axes swapped. It finds where the line reaches component 1 equal
    ''' to clipy and accepts the crossing only if its component 0 lies within min..max.
    ''' </summary>
    Public Function IntsecY(ByVal p0 As Vector, ByVal p1 As Vector, ByVal clipy As Double, ByVal min As Vector, ByVal max As Vector, ByRef p As Vector) As Boolean
        Dim buf As Double = (p1.x(0) - p0.x(0)) * (clipy - p0.x(1)) / (p1.x(1) - p0.x(1)) + p0.x(0)

        If Double.IsNaN(buf) Or Double.IsInfinity(buf) Then
            buf = (p1.x(0) - p0.x(0)) * (clipy - p0.x(1))
        End If

        If (buf < min.x(0) Or max.x(0) < buf) Then
            Return False
        End If

        p.x(0) = buf
        p.x(1) = clipy
        Return True
    End Function

    ''' <summary>
    ''' Tries the edges flagged in code in a fixed order: left, right, min of component 1, then max
    ''' of component 1. It stops at the first crossing that lands inside the box, which p then
    ''' holds. A False result, which LineClipping treats as rejection, means no flagged edge gave
    ''' such a crossing. The function has no declared return type, so the Boolean comes back as an
    ''' Object.
    ''' </summary>
    Public Function LineClippedPoint(ByVal code As Edge, ByVal p0 As Vector, ByVal p1 As Vector, ByVal min As Vector, ByVal max As Vector, ByRef p As Vector)
        If (code And Edge.LEFT) Then                                ' 直線を左クリッピング枠へ
            If (IntsecX(p0, p1, min.x(0), min, max, p)) Then
                Return True
            End If
        End If

        If (code And Edge.RIGHT) Then                               ' 直線を右クリッピング枠へ
            If (IntsecX(p0, p1, max.x(0), min, max, p)) Then
                Return True
            End If
        End If

        If (code And Edge.TOP) Then                                 ' 直線を下クリッピング枠へ
            If (IntsecY(p0, p1, min.x(1), min, max, p)) Then
                Return True
            End If
        End If

        If (code And Edge.BOTTOM) Then                              ' 直線を上クリッピング枠へ
            If (IntsecY(p0, p1, max.x(1), min, max, p)) Then
                Return True
            End If
        End If
        ' どの交点もクリッピング枠の外側なので，クリッピングを行わない

        Return False
    End Function
    ''' <summary>
    ''' Clips segment p0-p1 to min..max in components 0 and 1. It returns 0 when both ends were
    ''' already inside, -1 when the segment is rejected and 1 when it was clipped; p0 and p1 are
    ''' replaced only in the last case. Component 2 of each clipped end is recomputed by linear
    ''' interpolation against component 0.
    ''' </summary>
    Public Function LineClipping(ByRef p0 As Vector, ByRef p1 As Vector, ByVal min As Vector, ByVal max As Vector) As Integer
        Dim c0 As Edge
        Dim c1 As Edge
        ' The clones receive the crossing points, so the originals stay available as the base for
        ' interpolating component 2.
        Dim p0buf As Vector = CType(p0.Clone, Vector)
        Dim p1buf As Vector = CType(p1.Clone, Vector)

        c0 = SeqCode(p0, min, max)
        c1 = SeqCode(p1, min, max)

        If (c0 = 0 And c1 = 0) Then                                 ' すべての頂点がクリッピング枠内
            Return 0
        End If
        ' A shared outcode bit means both ends lie beyond the same edge, so no part of the segment
        ' can be inside.
        If (c0 And c1) Then                                         ' すべての頂点がクリッピング枠のある一辺の外側
            Return -1
        End If


        ' Each outside end is moved to its own crossing, always computed from the original p0 and
        ' p1.
        If (c0) Then
            If (Not (LineClippedPoint(c0, p0, p1, min, max, p0buf))) Then
                Return -1
            End If
        End If

        If (c1) Then
            If (Not (LineClippedPoint(c1, p0, p1, min, max, p1buf))) Then
                Return -1
            End If
        End If


        ' ab is the change of component 2 per unit of component 0. Example: p0 (-5, 5, 2) and p1
        ' (5, 5, 4) in the box (0, 0)-(10, 10). p0 is clipped to (0, 5), ab = 2 / 10 = 0.2, kx0 =
        ' 5, and its component 2 becomes 5 * 0.2 + 2 = 3. p1 is unchanged, so kx1 = 0 keeps its 4.
        Dim ab As Double = (p1.x(2) - p0.x(2)) / (p1.x(0) - p0.x(0))

        ' When both ends share component 0, the division fails and ab becomes the plain
        ' difference. Such a segment can only be clipped in component 1, so kx0 and kx1 are 0 and
        ' component 2 stays as it was.
        If Double.IsNaN(ab) Or Double.IsInfinity(ab) Then
            ab = p1.x(2) - p0.x(2)
        End If

        Dim kx0 As Double = p0buf.x(0) - p0.x(0)
        Dim kx1 As Double = p1buf.x(0) - p1.x(0)

        p0buf.x(2) = kx0 * ab + p0.x(2)
        p1buf.x(2) = kx1 * ab + p1.x(2)

        p0 = p0buf
        p1 = p1buf
        Return 1
    End Function
#End Region

#Region "Draw"
    ''' <summary>
    ''' Plain Bresenham segment in vcol, with no depth test and no shading. (l, t) is the viewport
    ''' center and (w, h) its size, and pixels outside that rectangle are skipped. Inside pixels are
    ''' written as B, G, R, A bytes at (Y * bmpWidth + X) * 4, so each row of the array must be
    ''' exactly bmpWidth * 4 bytes.
    ''' </summary>
    Public Sub DrawLine(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal p1 As Point, ByVal p2 As Point)
        ' l - w / 2 is a Double, and assigning it to an Integer rounds half to even: l = 10 and w
        ' = 5 give 7.5, stored as 8.
        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        Dim dx As Integer = p2.X - p1.X
        Dim dy As Integer = p2.Y - p1.Y
        Dim dxabs As Integer = Math.Abs(dx)
        Dim dyabs As Integer = Math.Abs(dy)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        ' bresenham's Method
        If (dyabs < dxabs) And (dx < 0) Or (dxabs <= dyabs) And (dy < 0) Then
            Dim tmp As Point = New Point(p1.X, p1.Y)
            p1 = p2
            p2 = tmp

            dx = -dx
            dy = -dy
        End If

        ' h0 accumulates the minor-axis distance each step, and the minor coordinate moves once h0
        ' passes the major distance. With dxabs 10 and dyabs 3, h0 runs 3, 6, 9, 12, so j first
        ' steps at the fourth pixel and h0 restarts from 2.
        Dim h0 As Integer = 0
        If (dyabs < dxabs) Then
            j = p1.Y
            For i = p1.X To p2.X
                h0 += dyabs
                If (dxabs < h0) Then
                    h0 -= dxabs
                    ' dy keeps its sign after the swap, so a line falling to the left is drawn
                    ' rightward with j decreasing.
                    If (dy < 0) Then
                        j -= 1
                    Else
                        j += 1
                    End If
                End If
                Dim p As Point = New Point(i, j)
                ' The bounds are inclusive at both ends, matching ZBuf's w + 1 columns and h + 1
                ' rows, though this overload does not touch ZBuf.
                If (0 <= p.X - sx) And (p.X - sx <= w) And (0 <= p.Y - sy) And (p.Y - sy <= h) Then
                    k = (p.Y * bmpWidth + p.X) * 4
                    rgbValues(k + 0) = vcol.B
                    rgbValues(k + 1) = vcol.G
                    rgbValues(k + 2) = vcol.R
                    rgbValues(k + 3) = vcol.A
                End If
            Next
        Else
            i = p1.X
            For j = p1.Y To p2.Y
                h0 += dxabs
                If (dyabs < h0) Then
                    h0 -= dyabs
                    If (dx < 0) Then
                        i -= 1
                    Else
                        i += 1
                    End If
                End If
                Dim p As Point = New Point(i, j)
                If (0 <= p.X - sx) And (p.X - sx <= w) And (0 <= p.Y - sy) And (p.Y - sy <= h) Then
                    k = (p.Y * bmpWidth + p.X) * 4
                    rgbValues(k + 0) = vcol.B
                    rgbValues(k + 1) = vcol.G
                    rgbValues(k + 2) = vcol.R
                    rgbValues(k + 3) = vcol.A
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-tested, shaded version of the Bresenham loop. Depth starts at z1 and grows by axz per
    ''' column on x-major lines, or by ayz per row otherwise. A pixel is written only if its depth
    ''' beats ZBuf or the cell is empty, and its color comes from lgt.GetColor with the normal n,
    ''' the material and cmrmat.
    ''' </summary>
    Public Sub DrawLine(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal p1 As Point, ByVal p2 As Point, ByVal z1 As Double, ByVal z2 As Double, ByVal axz As Double, ByVal ayz As Double, ByVal mtr As Material, ByVal cmrmat As Matrix)
        Dim inf As New Infinity(Range, Base)
        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        Dim dx As Integer = p2.X - p1.X
        Dim dy As Integer = p2.Y - p1.Y
        Dim dxabs As Integer = Math.Abs(dx)
        Dim dyabs As Integer = Math.Abs(dy)

        ' bresenham's Method
        If (dyabs < dxabs) And (dx < 0) Or (dxabs <= dyabs) And (dy < 0) Then
            Dim tmp As Point = New Point(p1.X, p1.Y)
            p1 = p2
            p2 = tmp

            dx = -dx
            dy = -dy


            ' The start depth must follow the swap, or depth would be interpolated from the wrong
            ' end. The slopes are per pixel of increasing x and y, so the swap leaves them as they
            ' are.
            Dim buf As Double = z1
            z1 = z2
            z2 = buf
        End If

        Dim i, j As Integer
        Dim h0 As Integer = 0
        Dim z As Double = z1
        If (dyabs < dxabs) Then
            j = p1.Y
            For i = p1.X To p2.X
                h0 += dyabs
                If (dxabs < h0) Then
                    h0 -= dxabs
                    If (dy < 0) Then
                        j -= 1
                    Else
                        j += 1
                    End If
                End If
                Dim p As Point = New Point(i, j)
                If (0 <= p.X - sx) And (p.X - sx <= w) And (0 <= p.Y - sy) And (p.Y - sy <= h) Then
                    ' ZBuf is indexed relative to the viewport corner, while the byte array uses
                    ' absolute bitmap coordinates.
                    Dim buf As Double = ZBuf(p.Y - sy, p.X - sx)
                    If (z < buf) Or buf = -1.0# Then
                        ' Rebuilds a point from the pixel. Component 1 runs from -1 at the
                        ' viewport's left edge to 1 at its right, and component 2 from 1 at the
                        ' top to -1 at the bottom. The depth then goes through InvFrustumInf or
                        ' straight into component 3.
                        Dim buf1 As New Vector(4, True)
                        buf1.x(0) = 1
                        buf1.x(1) = (p.X - l) / (w / 2)
                        buf1.x(2) = -(p.Y - t) / (h / 2)
                        buf1.x(3) = 0

                        If bInf Then
                            buf1 = inf.InvFrustumInf(buf1, z)
                        Else
                            buf1.x(3) = z
                        End If

                        Dim c As Color = lgt.GetColor(vcol, n, buf1, mtr, cmrmat, False)

                        Dim k As Integer = (p.Y * bmpWidth + p.X) * 4
                        rgbValues(k + 0) = c.B
                        rgbValues(k + 1) = c.G
                        rgbValues(k + 2) = c.R
                        rgbValues(k + 3) = c.A

                        ' The stored depth is pulled nearer by LineDelta / z1, where z1 is the
                        ' start depth after the swap, so the nudge is the same for every pixel of
                        ' the segment. A start depth of 4 stores z - 0.025 everywhere.
                        ZBuf(p.Y - sy, p.X - sx) = z - Math.Abs(LineDelta / z1)
                    End If
                End If
                ' The depth step is taken for every pixel of the loop, including skipped ones, so
                ' depth stays aligned with position after off-screen pixels.
                z += axz
            Next
        Else
            i = p1.X
            For j = p1.Y To p2.Y
                h0 += dxabs
                If (dyabs < h0) Then
                    h0 -= dyabs
                    If (dx < 0) Then
                        i -= 1
                    Else
                        i += 1
                    End If
                End If
                Dim p As Point = New Point(i, j)
                If (0 <= p.X - sx) And (p.X - sx <= w) And (0 <= p.Y - sy) And (p.Y - sy <= h) Then
                    Dim buf As Double = ZBuf(p.Y - sy, p.X - sx)
                    If (z < buf) Or buf = -1.0# Then
                        Dim buf1 As New Vector(4, True)
                        buf1.x(0) = 1
                        buf1.x(1) = (p.X - l) / (w / 2)
                        buf1.x(2) = -(p.Y - t) / (h / 2)
                        buf1.x(3) = 0

                        If bInf Then
                            buf1 = inf.InvFrustumInf(buf1, z)
                        Else
                            buf1.x(3) = z
                        End If
                        Dim c As Color = lgt.GetColor(vcol, n, buf1, mtr, cmrmat, False)

                        Dim k As Integer = (p.Y * bmpWidth + p.X) * 4
                        rgbValues(k + 0) = c.B
                        rgbValues(k + 1) = c.G
                        rgbValues(k + 2) = c.R
                        rgbValues(k + 3) = c.A

                        ZBuf(p.Y - sy, p.X - sx) = z - Math.Abs(LineDelta / z1)
                    End If
                End If
                z += ayz
            Next
        End If
    End Sub

    ''' <summary>
    ''' Projects a 3D segment, clips it to the viewport and then to non-negative depth, and hands
    ''' the result to the depth-tested DrawLine. The endpoints keep their component 3 as depth, so
    ''' depth is interpolated in screen space rather than recomputed per pixel.
    ''' </summary>
    Public Sub DrawClippingLine(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal mtr As Material, ByVal cmrmat As Matrix)
        Dim inf As New Infinity(Range, Base)
        Dim vp1 As Vector = CType(v1.Clone, Vector)
        Dim vp2 As Vector = CType(v2.Clone, Vector)
        vp1 = vp1.Homogeneous
        vp2 = vp2.Homogeneous

        Dim t1 As Vector
        Dim t2 As Vector

        ' With BInf the mapping is Infinity.FrustumInf. Otherwise components 1 and 2 of the Frs.ab
        ' result are divided by its component 3 and negated, component 0 is set to 1, and
        ' component 3 is restored to the point's own depth. The later draw methods repeat the same
        ' two branches.
        If bInf Then
            t1 = inf.FrustumInf(vp1)
            t2 = inf.FrustumInf(vp2)
        Else
            t1 = Frs.ab(vp1)
            t2 = Frs.ab(vp2)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
            t2.x(0) = 1
            t2.x(1) = -t2.x(1) / t2.x(3)
            t2.x(2) = -t2.x(2) / t2.x(3)
            t2.x(3) = vp2.x(3)
        End If

        Dim ss As New Vector(2)
        Dim ee As New Vector(2)
        Dim pp As New Vector(3)
        Dim qq As New Vector(3)

        ' ss and ee are the viewport corners in pixels; pp and qq are the endpoints as (pixel x,
        ' pixel y, depth). A normalized value of 0.5 with w = 200 and l = 100 lands at 0.5 * 100 +
        ' 100 = 150. Screen y is negated, so a positive component 2 goes up.
        ss.x(0) = -w / 2 + l
        ss.x(1) = -h / 2 + t
        ee.x(0) = w / 2 + l
        ee.x(1) = h / 2 + t
        pp.x(0) = t1.x(1) * (w / 2) + l
        pp.x(1) = -t1.x(2) * (h / 2) + t
        pp.x(2) = vp1.x(3)
        qq.x(0) = t2.x(1) * (w / 2) + l
        qq.x(1) = -t2.x(2) * (h / 2) + t
        qq.x(2) = vp2.x(3)

        ' First pass clips in pixel x and y; depth is re-interpolated against pixel x for any end
        ' that moves.
        If (LineClipping(pp, qq, ss, ee) < 0) Then
            Exit Sub
        End If

        ' Second pass reuses LineClipping on reordered components. The order (x, depth, y) puts
        ' depth where the y test was, so the bounds 0 to Double.MaxValue cut away the part with
        ' negative depth while y is re-interpolated against x.
        Dim ssbuf As Vector = ss
        Dim eebuf As Vector = ee
        ssbuf.x(1) = 0
        eebuf.x(1) = Double.MaxValue

        Dim ppbuf As New Vector(3)
        Dim qqbuf As New Vector(3)
        ppbuf.x(0) = pp.x(0)
        ppbuf.x(1) = pp.x(2)
        ppbuf.x(2) = pp.x(1)
        qqbuf.x(0) = qq.x(0)
        qqbuf.x(1) = qq.x(2)
        qqbuf.x(2) = qq.x(1)

        If (LineClipping(ppbuf, qqbuf, ssbuf, eebuf) < 0) Then
            Exit Sub
        End If

        ' Restores the (x, y, depth) order for drawing.
        pp.x(0) = ppbuf.x(0)
        pp.x(1) = ppbuf.x(2)
        pp.x(2) = ppbuf.x(1)
        qq.x(0) = qqbuf.x(0)
        qq.x(1) = qqbuf.x(2)
        qq.x(2) = qqbuf.x(1)

        Dim p1 As New Point(CInt(pp.x(0)), CInt(pp.x(1)))
        Dim p2 As New Point(CInt(qq.x(0)), CInt(qq.x(1)))
        Dim z1 As Double = pp.x(2)
        Dim z2 As Double = qq.x(2)
        ' Depth step per pixel column and per pixel row along the clipped segment, matching
        ' whichever axis DrawLine walks.
        Dim axz As Double = (qq.x(2) - pp.x(2)) / (qq.x(0) - pp.x(0))
        Dim ayz As Double = (qq.x(2) - pp.x(2)) / (qq.x(1) - pp.x(1))

        ' A zero span in pixel x makes the line y-major in DrawLine, so axz is never used there. A
        ' zero span in both axes gives a single pixel that uses only z1. The fallback values just
        ' keep the divisions finite.
        If Double.IsNaN(axz) Or Double.IsInfinity(axz) Then
            axz = qq.x(2) - pp.x(2)
        End If
        If Double.IsNaN(ayz) Or Double.IsInfinity(ayz) Then
            ayz = qq.x(2) - pp.x(2)
        End If
        DrawLine(rgbValues, bmpWidth, vcol, n, w, h, l, t, p1, p2, z1, z2, axz, ayz, mtr, cmrmat)
    End Sub

    ''' <summary>
    ''' Wire outline of a triangle. Each edge is projected and clipped on its own, so an edge that
    ''' leaves the viewport or crosses depth 0 loses only its outside part.
    ''' </summary>
    Public Sub DrawTriangle(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal n As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal v3 As Vector, ByVal mtr As Material, ByVal cmrmat As Matrix)
        DrawClippingLine(rgbValues, bmpWidth, vcol, n, w, h, l, t, v1, v2, mtr, cmrmat)
        DrawClippingLine(rgbValues, bmpWidth, vcol, n, w, h, l, t, v2, v3, mtr, cmrmat)
        DrawClippingLine(rgbValues, bmpWidth, vcol, n, w, h, l, t, v3, v1, mtr, cmrmat)
    End Sub

    ''' <summary>
    ''' Scanline fill of a projected triangle. The vertices are sorted by screen y, and the long
    ''' edge from top to bottom is walked together with a short edge that switches at the middle
    ''' vertex. Each row is filled between the two edges, with depth interpolated linearly along the
    ''' edges and across the span. A pixel needs positive depth as well as a win in ZBuf, and its
    ''' exact depth is stored.
    ''' </summary>
    Public Sub FillTriangle(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal tcol As Color, ByVal n As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal v3 As Vector, ByVal mtr As Material, ByVal cmrmat As Matrix)
        Dim inf As New Infinity(Range, Base)
        Dim vp1 As Vector = CType(v1.Clone, Vector)
        Dim vp2 As Vector = CType(v2.Clone, Vector)
        Dim vp3 As Vector = CType(v3.Clone, Vector)
        vp1 = vp1.Homogeneous
        vp2 = vp2.Homogeneous
        vp3 = vp3.Homogeneous

        Dim t1 As Vector
        Dim t2 As Vector
        Dim t3 As Vector

        If bInf Then
            t1 = inf.FrustumInf(vp1)
            t2 = inf.FrustumInf(vp2)
            t3 = inf.FrustumInf(vp3)
        Else
            t1 = Frs.ab(vp1)
            t2 = Frs.ab(vp2)
            t3 = Frs.ab(vp3)

            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
            t2.x(0) = 1
            t2.x(1) = -t2.x(1) / t2.x(3)
            t2.x(2) = -t2.x(2) / t2.x(3)
            t2.x(3) = vp2.x(3)
            t3.x(0) = 1
            t3.x(1) = -t3.x(1) / t3.x(3)
            t3.x(2) = -t3.x(2) / t3.x(3)
            t3.x(3) = vp3.x(3)
        End If

        ' スクリーン座標へ変換
        Dim v() As Vector = {New Vector(2), New Vector(2), New Vector(2)}

        ' Screen coordinates are rounded to whole pixels here, so the edge slopes below are slopes
        ' between pixel centers.
        v(0).x(0) = CInt(t1.x(1) * (w / 2)) + l
        v(0).x(1) = CInt(-t1.x(2) * (h / 2)) + t
        v(1).x(0) = CInt(t2.x(1) * (w / 2)) + l
        v(1).x(1) = CInt(-t2.x(2) * (h / 2)) + t
        v(2).x(0) = CInt(t3.x(1) * (w / 2)) + l
        v(2).x(1) = CInt(-t3.x(2) * (h / 2)) + t

        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        ' バブルソート(10,1,5)
        Dim buf As Double
        Dim k As Integer

        Dim hy As Integer
        Dim ey As Integer

        Dim hx As Integer
        Dim ex As Integer

        Dim z As Double
        Dim zb As Double

        Dim azx0 As Double

        Dim azz0 As Double

        Dim zz As Double
        Dim zzbuf As Double

        Dim j As Integer
        Dim i As Integer

        Dim px As Integer
        Dim ex1 As Integer
        Dim pz As Double
        Dim pz1 As Double

        ' The sort moves the top vertex to slot 0 and then orders the other two, swapping vp, t
        ' and v together so each vertex keeps its depth. For screen y values (10, 1, 5), 1 is
        ' below 10 and not above 5, so slots 0 and 1 swap to (1, 10, 5). Then 5 < 10 swaps slots 1
        ' and 2 to give (1, 5, 10).
        If v(1).x(1) < v(0).x(1) And v(1).x(1) <= v(2).x(1) Then
            Dim bufv As Vector = CType(vp1.Clone, Vector)
            vp1 = CType(vp2.Clone, Vector)
            vp2 = CType(bufv.Clone, Vector)
            bufv = CType(t1.Clone, Vector)
            t1 = CType(t2.Clone, Vector)
            t2 = CType(bufv.Clone, Vector)
            bufv = CType(v(0).Clone, Vector)
            v(0) = CType(v(1).Clone, Vector)
            v(1) = CType(bufv.Clone, Vector)
        ElseIf v(2).x(1) < v(0).x(1) And v(2).x(1) <= v(1).x(1) Then
            Dim bufv As Vector = CType(vp1.Clone, Vector)
            vp1 = CType(vp3.Clone, Vector)
            vp3 = CType(bufv.Clone, Vector)
            bufv = CType(t1.Clone, Vector)
            t1 = CType(t3.Clone, Vector)
            t3 = CType(bufv.Clone, Vector)
            bufv = CType(v(0).Clone, Vector)
            v(0) = CType(v(2).Clone, Vector)
            v(2) = CType(bufv.Clone, Vector)
        End If

        If v(2).x(1) < v(1).x(1) Then
            Dim bufv As Vector = CType(vp2.Clone, Vector)
            vp2 = CType(vp3.Clone, Vector)
            vp3 = CType(bufv.Clone, Vector)
            bufv = CType(t2.Clone, Vector)
            t2 = CType(t3.Clone, Vector)
            t3 = CType(bufv.Clone, Vector)
            bufv = CType(v(1).Clone, Vector)
            v(1) = CType(v(2).Clone, Vector)
            v(2) = CType(bufv.Clone, Vector)
        End If


        ' The first three are the x change per row along edges 0-1, 0-2 and 1-2. The last three
        ' are the depth change per row along the same edges, taken from component 3 of the
        ' vertices.
        Dim azxyz As Double = (v(1).x(0) - v(0).x(0)) / (v(1).x(1) - v(0).x(1))
        Dim azxzy As Double = (v(2).x(0) - v(0).x(0)) / (v(2).x(1) - v(0).x(1))
        Dim azyzy As Double = (v(2).x(0) - v(1).x(0)) / (v(2).x(1) - v(1).x(1))
        Dim azzxzy As Double = (vp2.x(3) - vp1.x(3)) / (v(1).x(1) - v(0).x(1))
        Dim azzyzy As Double = (vp3.x(3) - vp1.x(3)) / (v(2).x(1) - v(0).x(1))
        Dim azzzyzy As Double = (vp3.x(3) - vp2.x(3)) / (v(2).x(1) - v(1).x(1))


        ' A horizontal edge divides by zero, so its slope is replaced by the whole difference. For
        ' edge 0-1 with the top unclipped, the loop starts on v(1)'s row and resets to v(1) there,
        ' so that slope is not used.
        If Double.IsNaN(azxyz) Or Double.IsInfinity(azxyz) Then
            azxyz = v(1).x(0) - v(0).x(0)
        End If
        If Double.IsNaN(azxzy) Or Double.IsInfinity(azxzy) Then
            azxzy = v(2).x(0) - v(0).x(0)
        End If
        If Double.IsNaN(azyzy) Or Double.IsInfinity(azyzy) Then
            azyzy = v(2).x(0) - v(1).x(0)
        End If
        If Double.IsNaN(azzxzy) Or Double.IsInfinity(azzxzy) Then
            azzxzy = vp2.x(3) - vp1.x(3)
        End If
        If Double.IsNaN(azzyzy) Or Double.IsInfinity(azzyzy) Then
            azzyzy = vp3.x(3) - vp1.x(3)
        End If
        If Double.IsNaN(azzzyzy) Or Double.IsInfinity(azzzyzy) Then
            azzzyzy = vp3.x(3) - vp2.x(3)
        End If

        ' z and zb are the x positions on the short and long edge, and zz and zzbuf their depths;
        ' all four start at the top vertex.
        z = v(0).x(0)
        zb = v(0).x(0)

        ' hx and ex are the triangle's smallest and largest pixel x, and they later cap every
        ' span.
        hx = CInt(v(0).x(0))
        ex = CInt(v(0).x(0))
        If v(1).x(0) < hx Then
            hx = CInt(v(1).x(0))
        End If
        If v(2).x(0) < hx Then
            hx = CInt(v(2).x(0))
        End If
        If ex < v(1).x(0) Then
            ex = CInt(v(1).x(0))
        End If
        If ex < v(2).x(0) Then
            ex = CInt(v(2).x(0))
        End If

        zz = vp1.x(3)
        zzbuf = vp1.x(3)
        hy = CInt(v(0).x(1))
        ' The bottom vertex's own row is not filled.
        ey = CInt(v(2).x(1) - 1)

        ' 最上部のスキャンライン以外のクリッピング
        If (hy < -h / 2 + t) Then
            ' When the top vertex is above the viewport, the edge positions are advanced by the
            ' rows lying above it, and the loop starts at the viewport's top row. If the middle
            ' vertex is also above, the short side restarts at v(1) and advances along edge 1-2,
            ' only for the rows below v(1).
            Dim ytop As Integer = CInt(-h / 2 + t)
            Dim fly As Integer = ytop - hy
            hy = ytop

            If (v(1).x(1) < ytop) Then
                z = v(1).x(0)
                zz = vp2.x(3)

                azx0 = azyzy
                azz0 = azzzyzy

                fly = CInt(ytop - v(1).x(1))
            Else
                azx0 = azxyz
                azz0 = azzxzy
            End If

            ' Example where only the top vertex is above the viewport: with the viewport top at
            ' row 0 and v(0) at row -10, fly is 10. Both edges then move ten rows along their
            ' slopes before the loop starts at row 0.
            z += fly * azx0
            zz += fly * azz0
            zb += fly * azxzy
            zzbuf += fly * azzyzy
        End If

        ' Rows below the viewport bottom are dropped.
        If (h / 2 + t < ey) Then
            ey = CInt(h / 2 + t)
        End If
        For j = hy To ey

            ' Both edges are stepped at the top of each row, before the span is drawn. The short
            ' edge jumps to v(1) on its row and then follows edge 1-2.
            If (j = v(1).x(1)) Then
                z = v(1).x(0)
                zz = vp2.x(3)
            ElseIf (j < v(1).x(1)) Then
                z += azxyz
                zz += azzxzy
            Else
                z += azyzy
                zz += azzzyzy
            End If
            zb += azxzy
            zzbuf += azzyzy

            ' The edge with the smaller x becomes the span's left end and carries its own depth.
            If (z < zb) Then
                px = CInt(z)
                ex1 = CInt(zb)
                pz = zz
                pz1 = zzbuf
            Else
                px = CInt(zb)
                ex1 = CInt(z)
                pz = zzbuf
                pz1 = zz
            End If

            If (px < hx) Then
                px = hx
            End If

            If (ex < ex1) Then
                ex1 = ex
            End If

            ' Spans are cut to the viewport edges in x after the bounding-box cap.
            If (px < -w / 2 + l) Then
                px = CInt(-w / 2 + l)
            End If
            If (w / 2 + l < ex1) Then
                ex1 = CInt(w / 2 + l)
            End If

            ' Depth change per pixel across the span. A one-pixel span divides by zero, but its
            ' pixel uses pz before azz is ever added, and a span with ex1 < px draws nothing.
            Dim azz As Double = (pz1 - pz) / (ex1 - px)
            Dim zzz As Double = pz
            For i = px To ex1
                Dim p As New Point(i, j)
                If (0 <= p.X - sx) And (p.X - sx <= w) And (0 <= p.Y - sy) And (p.Y - sy <= h) Then
                    buf = ZBuf(p.Y - sy, p.X - sx)

                    ' Besides winning the depth test, the depth must be positive, so parts at or
                    ' behind depth 0 are skipped. The strict less-than means an earlier outline,
                    ' stored slightly nearer, survives.
                    If (((zzz < buf) Or buf = -1) And (0 < zzz)) Then

                        Dim buf1 As New Vector(4, True)
                        buf1.x(0) = 1
                        buf1.x(1) = (p.X - l) / (w / 2)
                        buf1.x(2) = -(p.Y - t) / (h / 2)
                        buf1.x(3) = 0

                        If bInf Then
                            buf1 = inf.InvFrustumInf(buf1, zzz)
                        Else
                            buf1.x(3) = zzz
                        End If
                        Dim c As Color = lgt.GetColor(tcol, n, buf1, mtr, cmrmat, False)

                        k = (p.Y * bmpWidth + p.X) * 4
                        rgbValues(k + 0) = c.B
                        rgbValues(k + 1) = c.G
                        rgbValues(k + 2) = c.R
                        rgbValues(k + 3) = c.A
                        ' The fill stores its exact depth, with no LineDelta nudge.
                        ZBuf(p.Y - sy, p.X - sx) = zzz
                    End If
                End If
                zzz += azz
            Next
        Next
    End Sub
#End Region

#Region "Ellipse"
    ''' <summary>
    ''' Gives the depth z and normal n for pixel offset (x, y) from the center of the projected box
    ''' between v1 and v2. Two angles come from acos(x / rx) and acos(y / ry). UnitVec(3) * -r is
    ''' turned about UnitVec(1) * r, then UnitVec(1) * r is turned about the result. The depth is
    ''' the final vector's component 3 added to v1's depth. Each call reprojects both corners, so
    ''' DrawEllipse and FillEllipse pay that cost for every pixel.
    ''' </summary>
    Public Sub SetZN(ByRef z As Double, ByRef n As Vector, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer)
        Dim inf As New Infinity(Range, Base)

        Dim vp1 As Vector = CType(v1.Clone, Vector)
        Dim vp2 As Vector = CType(v2.Clone, Vector)
        vp1 = vp1.Homogeneous
        vp2 = vp2.Homogeneous

        Dim t1 As Vector
        Dim t2 As Vector

        If bInf Then
            t1 = inf.FrustumInf(vp1)
            t2 = inf.FrustumInf(vp2)
        Else
            t1 = Frs.ab(vp1)
            t2 = Frs.ab(vp2)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
            t2.x(0) = 1
            t2.x(1) = -t2.x(1) / t2.x(3)
            t2.x(2) = -t2.x(2) / t2.x(3)
            t2.x(3) = vp2.x(3)
        End If
        ' Uses the same projection and pixel mapping as DrawEllipse, so rx and ry here agree with
        ' the caller's.
        Dim px As Integer = CInt(t1.x(1) * (w / 2)) + l
        Dim py As Integer = CInt(-t1.x(2) * (h / 2)) + t

        Dim qx As Integer = CInt(t2.x(1) * (w / 2)) + l
        Dim qy As Integer = CInt(-t2.x(2) * (h / 2)) + t

        Dim dx As Integer = Math.Abs(qx - px)
        Dim dy As Integer = Math.Abs(qy - py)

        Dim r1 As Rectangle = New Rectangle(px, py, dx, dy)

        ' Width / 2 is a Double, and the Integer assignment rounds half to even: a width of 7
        ' gives 3.5 + 1 = 4.5, stored as 4, while a width of 8 gives 5.
        Dim rx As Integer = r1.Width / 2 + 1
        Dim ry As Integer = r1.Height / 2 + 1

        Dim az As Double
        Dim an As Double

        ' For |x| > rx, acos returns NaN, which is replaced by 0. acos(y / ry) has no such guard,
        ' so y must stay within ±ry for a defined result. acos yields 0 to π, and π only for x =
        ' -rx.
        az = Math.Acos(x / rx)
        If Double.IsNaN(az) Then az = 0.0#

        an = Math.Acos(y / ry)

        Dim vx As New Vector(4, True)
        vx = vx.UnitVec(1) * r
        Dim vz As New Vector(4, True)
        vz = vz.UnitVec(3) * -r
        vz = vz.RotAxisQuat(vx, an)
        n = vx.RotAxisQuat(vz, az)

        ' At x = -rx, az is π, and the depth is taken from vz instead of n.
        If Math.Abs(az) = (Math.PI) Then
            z = vz.x(3) + vp1.x(3)
        Else
            z = n.x(3) + vp1.x(3)
        End If

        ' Only the normal is normalized; the depth above used the vector scaled by r.
        n = n.NormalVec
    End Sub

    ''' <summary>
    ''' Outline of a sphere's projected ellipse; nothing is drawn when either corner has a negative
    ''' component 3. The box between the two projected corners gives the half sizes rx and ry. Each
    ''' upper row j is mirrored to the lower half, and on each side only the pixels between the
    ''' half-widths of rows j and j + 1 are drawn, forming a ring one step wide. Depth and normal
    ''' come from SetZN for each pixel.
    ''' </summary>
    Public Sub DrawEllipse(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal mtr As Material, ByVal cmrmat As Matrix)
        If (v1.x(3) < 0 Or v2.x(3) < 0) Then Exit Sub

        Dim inf As New Infinity(Range, Base)
        Dim k As Integer
        Dim i As Integer
        Dim j As Integer

        Dim pzbuf As Double


        Dim vp1 As Vector = CType(v1.Clone, Vector)
        Dim vp2 As Vector = CType(v2.Clone, Vector)
        vp1 = vp1.Homogeneous
        vp2 = vp2.Homogeneous

        Dim t1 As Vector
        Dim t2 As Vector

        If bInf Then
            t1 = inf.FrustumInf(vp1)
            t2 = inf.FrustumInf(vp2)
        Else
            t1 = Frs.ab(vp1)
            t2 = Frs.ab(vp2)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
            t2.x(0) = 1
            t2.x(1) = -t2.x(1) / t2.x(3)
            t2.x(2) = -t2.x(2) / t2.x(3)
            t2.x(3) = vp2.x(3)
        End If

        Dim px As Integer = CInt(t1.x(1) * (w / 2)) + l
        Dim py As Integer = CInt(-t1.x(2) * (h / 2)) + t

        Dim qx As Integer = CInt(t2.x(1) * (w / 2)) + l
        Dim qy As Integer = CInt(-t2.x(2) * (h / 2)) + t

        Dim dx As Integer = Math.Abs(qx - px)
        Dim dy As Integer = Math.Abs(qy - py)

        ' The box starts at the first corner's pixel, and the center sits at (r1.X + rx, r1.Y +
        ' ry). The ellipse therefore lies between the corners only when v1 projects to the
        ' upper-left one.
        Dim r1 As Rectangle = New Rectangle(px, py, dx, dy)

        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2


        Dim pz As Double
        Dim n As New Vector(4, True)

        Dim rx As Integer = r1.Width / 2 + 1
        Dim ry As Integer = r1.Height / 2 + 1
        Dim ry1 As Integer = ry
        ' Limits the rows scanned. With h = 400 and t = 200 the cap is (200 + 200) / 2 + 1 = 201,
        ' so a larger ry only visits the 201 rows nearest the center on each side.
        If (h / 2 + t) / 2 + 1 < ry Then
            ry1 = CInt((h / 2 + t) / 2 + 1)
        End If

        ' Only the upper half is computed, and k = 1 mirrors row j to -j - 1. With ry = 5, j runs
        ' from -5 to -1 and the mirror gives 4 to 0, ten rows in all.
        For j = (-ry1) To (-1)
            ' rx times cos(asin(j / ry)) equals rx * sqrt(1 - (j / ry)^2), the ellipse's
            ' half-width at row j. With rx = ry = 5, row -5 gives 0 and row -4 gives 3, so the
            ' left run covers -3 to 0 and the right run 0 to 3.
            Dim buf1 As Double = Math.Asin((j) / Math.Abs(ry))
            Dim buf2 As Double = Math.Cos(buf1) * Math.Abs(rx)

            ' Rows whose half-width exceeds (w / 2 + l) / 2 + 1 are skipped entirely.
            If (w / 2 + l) / 2 + 1 < Math.Abs(buf2) Then
                Continue For
            End If

            Dim buf3 As Double = Math.Asin((j + 1) / Math.Abs(ry))
            Dim buf4 As Double = Math.Cos(buf3) * Math.Abs(rx)

            Dim p1 As Point


            Dim jj As Integer = j
            For k = 0 To 1

                If k = 1 Then
                    jj = -jj - 1
                End If


                For i = CInt(-buf4) To CInt(-buf2)
                    p1 = New Point(i + r1.X + rx, jj + r1.Y + ry)

                    If (0 <= p1.X - sx) And (p1.X - sx <= w) And (0 <= p1.Y - sy) And (p1.Y - sy <= h) Then

                        pzbuf = ZBuf(p1.Y - sy, p1.X - sx)

                        ' SetZN receives the offsets i and jj from the center, not the absolute
                        ' pixel.
                        SetZN(pz, n, v1, v2, r, i, jj, w, h, l, t)

                        If pz < pzbuf Or pzbuf = -1.0# Then
                            Dim buf As New Vector(4, True)
                            buf.x(0) = 1
                            buf.x(1) = (p1.X - l) / (w / 2)
                            buf.x(2) = -(p1.Y - t) / (h / 2)
                            buf.x(3) = 0

                            If bInf Then
                                buf = inf.InvFrustumInf(buf, pz)
                            Else
                                buf.x(3) = pz
                            End If
                            Dim c As Color = lgt.GetColor(vcol, n, buf, mtr, cmrmat, True)

                            Dim address As Integer = (p1.Y * bmpWidth + p1.X) * 4
                            rgbValues(address + 0) = c.B
                            rgbValues(address + 1) = c.G
                            rgbValues(address + 2) = c.R
                            rgbValues(address + 3) = c.A

                            ' The stored depth is nudged nearer by LineDelta / pz, so the fill
                            ' drawn afterwards leaves the ring visible.
                            ZBuf(p1.Y - sy, p1.X - sx) = pz - Math.Abs(LineDelta / pz)
                        End If
                    End If
                Next

                For i = CInt(buf2) To CInt(buf4)
                    p1 = New Point(i + r1.X + rx, jj + r1.Y + ry)


                    If (0 <= p1.X - sx) And (p1.X - sx <= w) And (0 <= p1.Y - sy) And (p1.Y - sy <= h) Then
                        pzbuf = ZBuf(p1.Y - sy, p1.X - sx)

                        SetZN(pz, n, v1, v2, r, i, jj, w, h, l, t)

                        If pz < pzbuf Or pzbuf = -1.0# Then
                            Dim buf As New Vector(4, True)
                            buf.x(0) = 1
                            buf.x(1) = (p1.X - l) / (w / 2)
                            buf.x(2) = -(p1.Y - t) / (h / 2)
                            buf.x(3) = 0

                            If bInf Then
                                buf = inf.InvFrustumInf(buf, pz)
                            Else
                                buf.x(3) = pz
                            End If
                            Dim c As Color = lgt.GetColor(vcol, n, buf, mtr, cmrmat, True)

                            Dim address As Integer = (p1.Y * bmpWidth + p1.X) * 4
                            rgbValues(address + 0) = c.B
                            rgbValues(address + 1) = c.G
                            rgbValues(address + 2) = c.R
                            rgbValues(address + 3) = c.A

                            ZBuf(p1.Y - sy, p1.X - sx) = pz - Math.Abs(LineDelta / pz)
                        End If
                    End If
                Next

            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills the whole projected ellipse with per-pixel depth, normal and shading. Unlike
    ''' DrawEllipse it writes exact depths. Render calls it after DrawEllipse.
    ''' </summary>
    Public Sub FillEllipse(ByRef rgbValues As Byte(), ByVal bmpWidth As Integer, ByVal vcol As Color, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal v1 As Vector, ByVal v2 As Vector, ByVal r As Double, ByVal mtr As Material, ByVal cmrmat As Matrix)
        ' Each row pair is filled from -pr to pr. Unlike in the outline, a row wider than (w / 2 +
        ' l) / 2 + 1 is still drawn, only capped to that half-width.
        If (v1.x(3) < 0 Or v2.x(3) < 0) Then Exit Sub

        Dim inf As New Infinity(Range, Base)
        Dim k As Integer
        Dim i As Integer
        Dim j As Integer

        Dim pzbuf As Double


        Dim vp1 As Vector = CType(v1.Clone, Vector)
        Dim vp2 As Vector = CType(v2.Clone, Vector)
        vp1 = vp1.Homogeneous
        vp2 = vp2.Homogeneous

        Dim t1 As Vector
        Dim t2 As Vector

        If bInf Then
            t1 = inf.FrustumInf(vp1)
            t2 = inf.FrustumInf(vp2)
        Else
            t1 = Frs.ab(vp1)
            t2 = Frs.ab(vp2)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
            t2.x(0) = 1
            t2.x(1) = -t2.x(1) / t2.x(3)
            t2.x(2) = -t2.x(2) / t2.x(3)
            t2.x(3) = vp2.x(3)
        End If


        Dim px As Integer = CInt(t1.x(1) * (w / 2)) + l
        Dim py As Integer = CInt(-t1.x(2) * (h / 2)) + t

        Dim qx As Integer = CInt(t2.x(1) * (w / 2)) + l
        Dim qy As Integer = CInt(-t2.x(2) * (h / 2)) + t

        Dim dx As Integer = Math.Abs(qx - px)
        Dim dy As Integer = Math.Abs(qy - py)

        Dim r1 As Rectangle = New Rectangle(px, py, dx, dy)
        Dim pr As Integer
        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        Dim pz As Double
        Dim n As New Vector(4, True)

        Dim rx As Integer = r1.Width / 2 + 1
        Dim ry As Integer = r1.Height / 2 + 1
        Dim ry1 As Integer = ry
        If (h / 2 + t) / 2 + 1 < ry Then
            ry1 = CInt((h / 2 + t) / 2 + 1)
        End If
        For j = (-ry1) To (-1)
            Dim buf1 As Double = Math.Asin((j) / Math.Abs(ry))
            Dim buf2 As Double = Math.Cos(buf1) * Math.Abs(rx)

            Dim buf3 As Double = Math.Asin((j + 1) / Math.Abs(ry))
            Dim buf4 As Double = Math.Cos(buf3) * Math.Abs(rx)

            ' pr uses the half-width at row j + 1, the one nearer the center, so the fill reaches
            ' the outer edge of the outline ring.
            pr = CInt(Math.Abs(buf4))

            If (w / 2 + l) / 2 + 1 < pr Then
                pr = CInt((w / 2 + l) / 2 + 1)
            End If
            Dim p1 As Point

            Dim jj As Integer = j
            For k = 0 To 1
                If k = 1 Then
                    jj = -jj - 1
                End If

                For i = (-pr) To pr
                    p1 = New Point(i + r1.X + rx, jj + r1.Y + ry)

                    If (0 <= p1.X - sx) And (p1.X - sx <= w) And (0 <= p1.Y - sy) And (p1.Y - sy <= h) Then

                        pzbuf = ZBuf(p1.Y - sy, p1.X - sx)

                        SetZN(pz, n, v1, v2, r, i, jj, w, h, l, t)

                        ' Unlike FillTriangle there is no positive-depth check; pixels are chosen
                        ' by the depth test alone, after the early exit for negative corner
                        ' depths.
                        If (pz < pzbuf) Or pzbuf = -1.0# Then
                            Dim buf As New Vector(4, True)

                            buf.x(0) = 1
                            buf.x(1) = (p1.X - l) / (w / 2)
                            buf.x(2) = -(p1.Y - t) / (h / 2)
                            buf.x(3) = 0

                            If bInf Then
                                buf = inf.InvFrustumInf(buf, pz)
                            Else
                                buf.x(3) = pz
                            End If
                            Dim c As Color = lgt.GetColor(vcol, n, buf, mtr, cmrmat, True)

                            Dim address As Integer = (p1.Y * bmpWidth + p1.X) * 4
                            rgbValues(address + 0) = c.B
                            rgbValues(address + 1) = c.G
                            rgbValues(address + 2) = c.R
                            rgbValues(address + 3) = c.A

                            ZBuf(p1.Y - sy, p1.X - sx) = pz

                        End If
                    End If
                Next
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Decides whether an object's label may be drawn. The anchor v1 must have a non-negative
    ''' component 3, project inside the viewport, and be nearer than what ZBuf holds there or land
    ''' on an empty cell. Render calls it before drawing the object itself, so only objects drawn
    ''' earlier can hide the label.
    ''' </summary>
    Public Function CheckLabel(ByVal v1 As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer) As Boolean
        If (v1.x(3) < 0) Then Return False
        Dim inf As New Infinity(Range, Base)
        Dim vp1 As Vector = CType(v1.Clone, Vector)

        vp1 = vp1.Homogeneous
        Dim t1 As Vector
        If bInf Then
            t1 = inf.FrustumInf(vp1)
        Else
            t1 = Frs.ab(vp1)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
        End If
        Dim px As Double = t1.x(1) * (w / 2) + l
        Dim py As Double = -t1.x(2) * (h / 2) + t
        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        ' The bounds test runs on the unrounded position, so the CInt results below stay within
        ' 0..w and 0..h of the viewport.
        If (0 <= px - sx) And (px - sx <= w) And (0 <= py - sy) And (py - sy <= h) Then
            Dim p As New Point(CInt(px), CInt(py))

            ' クリッピングしてすでに描画している物体の隠面消去
            Dim z As Double = vp1.x(3)
            Dim bufz As Double = ZBuf(p.Y - sy, p.X - sx)

            If (z < bufz) Or bufz = -1.0# Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Draws a label's text beside the projected anchor with a leader line and an underline, with
    ''' no depth test; that check is left to CheckLabel. A negative offset.X puts the text to the
    ''' left of the anchor. Example: anchor (100, 50), offset (-10, 5) and text 40 by 12 put the
    ''' text at (50, 55). The leader runs from (100, 50) to (90, 67), and the underline from 90 to
    ''' 50 along row 67.
    ''' </summary>
    Public Sub DrawLabel(ByRef gPic As Graphics, ByVal v1 As Vector, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal lbl As Label)
        If (lbl.str = "") Then Exit Sub
        Dim inf As New Infinity(Range, Base)
        Dim vp1 As Vector = CType(v1.Clone, Vector)
        vp1 = vp1.Homogeneous

        Dim t1 As Vector
        If bInf Then
            t1 = inf.FrustumInf(vp1)
        Else
            t1 = Frs.ab(vp1)
            t1.x(0) = 1
            t1.x(1) = -t1.x(1) / t1.x(3)
            t1.x(2) = -t1.x(2) / t1.x(3)
            t1.x(3) = vp1.x(3)
        End If

        Dim px As Double = t1.x(1) * (w / 2) + l
        Dim py As Double = -t1.x(2) * (h / 2) + t
        Dim sx As Integer = l - w / 2
        Dim sy As Integer = t - h / 2

        If (0 <= px - sx) And (px - sx <= w) And (0 <= py - sy) And (py - sy <= h) Then
            Dim p As New Point(CInt(px), CInt(py))

            Dim z As Double = vp1.x(3)

            Dim sf As New StringFormat
            ' The layout width of 1000 bounds the measurement, so a longer string wraps and
            ' measures taller.
            Dim strSize As SizeF = gPic.MeasureString(lbl.str, lbl.fnt, 1000, sf)

            Dim lx, ly, lx1, lx2, ly1 As Integer

            If lbl.offset.X < 0 Then
                lx = CInt(p.X + lbl.offset.X - strSize.Width)
                ly = p.Y + lbl.offset.Y
                lx1 = CInt(lx + strSize.Width)
                lx2 = lx
                ly1 = CInt(ly + strSize.Height)
            Else
                lx = p.X + lbl.offset.X
                ly = p.Y + lbl.offset.Y
                lx1 = lx
                lx2 = CInt(lx + strSize.Width)
                ly1 = CInt(ly + strSize.Height)
            End If
            Dim buf As Pen = New Pen(lbl.col)

            gPic.DrawLine(buf, p.X, p.Y, lx1, ly1)
            gPic.DrawLine(buf, lx1, ly1, lx2, ly1)

            Dim br As SolidBrush = New SolidBrush(lbl.col)

            gPic.DrawString(lbl.str, lbl.fnt, br, lx, ly)
            ' The pen, brush and format created here are disposed; gPic belongs to the caller.
            br.Dispose()
            buf.Dispose()
            sf.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws everything into bmp and then onto gPic; w and h give the viewport size and (l, t) its
    ''' center in bitmap pixels. With b False, polygons are drawn as outlines only, without
    ''' back-face rejection, and triangle and sphere fills are skipped.
    ''' </summary>
    Public Sub Render(ByRef gPic As Graphics, ByRef bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal l As Integer, ByVal t As Integer, ByVal b As Boolean)
        ' ロック範囲の決定
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)

        ' LockBitsメソッドを使ってBitmapData型を得る
        Dim bmpData As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadWrite, bmp.PixelFormat)

        ' RGB値を格納する配列を用意
        Dim address As IntPtr = bmpData.Scan0
        ' Stride may be negative for bottom-up bitmaps, hence the absolute value. The draw methods
        ' address pixels as (Y * Width + X) * 4, so the format must use 4 bytes per pixel with
        ' rows of exactly Width * 4 bytes.
        Dim sz As Integer = Math.Abs(bmpData.Stride) * bmp.Height

        Dim rgbValues(0 To sz - 1) As Byte
        ' rgbValuesにRGB値をコピー
        Runtime.InteropServices.Marshal.Copy(address, rgbValues, 0, sz)

        Dim bmpWidth As Integer = bmp.Width

        ' w and h are capped at the bitmap size minus one, since the viewport bounds tests are
        ' inclusive at w and h.
        If bmp.Width <= w Then
            w = bmp.Width - 1
        End If


        If bmp.Height <= h Then
            h = bmp.Height - 1
        End If


        ' ReDim bounds are inclusive, so ZBuf gets h + 1 rows and w + 1 columns, matching those
        ' inclusive tests.
        ReDim ZBuf(h, w)

        ' スクリーン外のクリア
        Dim i, j, k As Integer

        For j = 0 To h
            For i = 0 To w
                ZBuf(j, i) = -1.0#
            Next
        Next

        ' オブジェクトの個数
        Dim pysbuf(Poly.Count - 1) As Vector
        ' These arrays hold, for each object, whether a label is due and the anchor it was checked
        ' at. With a Count of 0 the upper bound is -1, which in VB gives an empty array, and the
        ' loops over that queue do not run.
        Dim pysfg(Poly.Count - 1) As Boolean

        Dim psbuf(Sphr.Count - 1) As Vector
        Dim psfg(Sphr.Count - 1) As Boolean

        Dim plsbuf(Line.Count - 1) As Vector
        Dim plsfg(Line.Count - 1) As Boolean

        For k = 0 To Poly.Count - 1
            pysfg(k) = False
        Next
        For k = 0 To Sphr.Count - 1
            psfg(k) = False
        Next
        For k = 0 To Line.Count - 1
            plsfg(k) = False
        Next

        ' 光源の位置を更新
        ' A default Light has no px and keeps its Mat.
        If lgt.px IsNot Nothing Then lgt.Mat = lgt.px.Mat

        ' Draw Polygon
        For k = 0 To Poly.Count - 1
            Dim CameraMatBuf As New Matrix(4)
            ' With Local.bcmr set, the object's matrix is used as it is, with no camera transform.
            ' Otherwise it is premultiplied by the inverse of Camera.Mat * CameraMat.
            If Poly.buf(k).Local.bcmr Then
                CameraMatBuf = CameraMatBuf.UnitMat
            Else
                CameraMatBuf = Camera.Mat
                CameraMatBuf *= CameraMat
                Dim buf As Double
                CameraMatBuf = CameraMatBuf.InverseMat(buf)
            End If

            ' This copy, taken before the object's matrix is applied, is what the shading calls
            ' receive as cmrmat.
            Dim CameraMatBufbuf As Matrix = CType(CameraMatBuf.Clone, Matrix)

            ' カメラからのオブジェクトの変換行列
            CameraMatBuf *= Poly.buf(k).Local.Mat
            CameraMatBuf = CameraMatBuf.Homogeneous

            Dim CameraMatBufbuf2 As Matrix = CType(CameraMatBuf.Clone, Matrix)
            ' with 法線
            Dim CameraMatBufbuf3 As New Matrix(4)
            Dim buf1 As Double
            ' The inverse transpose of the full transform carries normals so they stay
            ' perpendicular to transformed surfaces under non-uniform scaling.
            CameraMatBufbuf3 = CameraMatBufbuf2.InverseMat(buf1)
            CameraMatBufbuf3 = CameraMatBufbuf3.TransposedMat
            CameraMatBufbuf3 = CameraMatBufbuf3.Homogeneous

            ' The anchor is tested before the object's triangles are drawn.
            Dim pos As Vector = CameraMatBuf.Pos
            Dim bfg As Boolean = CheckLabel(pos, w, h, l, t)

            For j = 0 To Poly.buf(k).v.Length - 1
                Dim n As Vector
                Dim v As Vector
                Dim nbuf As Vector
                Dim vbuf(2) As Vector

                ' n, the normal taken through the inverse transpose, only decides facing below.
                ' The draw calls receive v, the same stored vector taken through CameraMatBuf.
                n = CameraMatBufbuf3 * Poly.buf(k).v(j).n
                n = n.Homogeneous


                v = CameraMatBuf * Poly.buf(k).v(j).n
                v = v.Homogeneous

                vbuf(0) = CameraMatBuf * Poly.buf(k).v(j).v(0)
                vbuf(0) = vbuf(0).Homogeneous

                vbuf(1) = CameraMatBuf * Poly.buf(k).v(j).v(1)
                vbuf(1) = vbuf(1).Homogeneous

                vbuf(2) = CameraMatBuf * Poly.buf(k).v(j).v(2)
                vbuf(2) = vbuf(2).Homogeneous

                ' nbuf is the vertex with the largest component 3, and ties fall through to
                ' vbuf(2). For depths (3, 7, 5), vbuf(1) is chosen.
                If vbuf(1).x(3) < vbuf(0).x(3) And vbuf(2).x(3) < vbuf(0).x(3) Then
                    nbuf = CType(vbuf(0).Clone, Vector)
                ElseIf vbuf(2).x(3) < vbuf(1).x(3) And vbuf(0).x(3) < vbuf(1).x(3) Then
                    nbuf = CType(vbuf(1).Clone, Vector)
                Else
                    nbuf = CType(vbuf(2).Clone, Vector)
                End If

                Dim at As Double = nbuf.Dot(n)

                ' Triangles with at <= 0 are drawn, and with b False every triangle is drawn.
                If at <= 0 Or b = False Then
                    ' ポリゴン
                    DrawTriangle(rgbValues, bmpWidth, Poly.buf(k).v(j).vcol, v, w, h, l, t, vbuf(0), vbuf(1), vbuf(2), Poly.buf(k).v(j).mtr, CameraMatBufbuf)

                    ' ポリゴンを塗りつぶし
                    If Not Poly.buf(k).v(j).tcol = System.Drawing.Color.Black And b = True Then
                        ' Edges are drawn before the fill, whose strict depth test then leaves the
                        ' nudged edges showing. Color's = also compares whether a color is a named
                        ' one, so only the named Black skips the fill; a black made with FromArgb
                        ' is still filled.
                        FillTriangle(rgbValues, bmpWidth, Poly.buf(k).v(j).tcol, v, w, h, l, t, vbuf(0), vbuf(1), vbuf(2), Poly.buf(k).v(j).mtr, CameraMatBufbuf)
                    End If
                End If
            Next

            If bfg Then
                pysfg(k) = True
                pysbuf(k) = CType(pos.Clone, Vector)
            End If
        Next

        ' Draw Sphere
        For k = 0 To Sphr.Count - 1
            Dim p As New Infinity(Range, Base)

            Dim CameraMatBuf As New Matrix(4)
            If Sphr.buf(k).Local.bcmr Then
                CameraMatBuf = CameraMatBuf.UnitMat
            Else
                CameraMatBuf = Camera.Mat
                CameraMatBuf *= CameraMat
                Dim buf As Double
                CameraMatBuf = CameraMatBuf.InverseMat(buf)
            End If
            Dim bufm As Matrix = CType(CameraMatBuf.Clone, Matrix)

            CameraMatBuf *= Sphr.buf(k).Local.Mat
            CameraMatBuf = CameraMatBuf.Homogeneous

            Dim pos As Vector = CameraMatBuf.Pos
            Dim bfg As Boolean = CheckLabel(pos, w, h, l, t)

            Dim v1 As Vector
            Dim v2 As Vector
            Dim t1 As Vector
            Dim t2 As Vector

            ' v1 and v2 take the transformed Sphr.buf(k).v.v, with v.r subtracted from component 1
            ' and added to component 2 for v1 and the reverse for v2. They end up on opposite
            ' corners in the plane of components 1 and 2, which DrawEllipse and FillEllipse use as
            ' their box.
            v1 = CType(Sphr.buf(k).v.v.Clone, Vector)
            v1 = CameraMatBuf * v1
            v1.x(1) -= Sphr.buf(k).v.r
            v1.x(2) += Sphr.buf(k).v.r
            v1 = v1.Homogeneous

            v2 = CType(Sphr.buf(k).v.v.Clone, Vector)
            v2 = CameraMatBuf * v2
            v2.x(1) += Sphr.buf(k).v.r
            v2.x(2) -= Sphr.buf(k).v.r
            v2 = v2.Homogeneous


            If bInf Then
                t1 = p.FrustumInf(v1)
                t2 = p.FrustumInf(v2)
            Else
                t1 = Frs.ab(v1)
                t2 = Frs.ab(v2)
                t1.x(0) = 1
                t1.x(1) = -t1.x(1) / t1.x(3)
                t1.x(2) = -t1.x(2) / t1.x(3)
                t1.x(3) = v1.x(3)
                t2.x(0) = 1
                t2.x(1) = -t2.x(1) / t2.x(3)
                t2.x(2) = -t2.x(2) / t2.x(3)
                t2.x(3) = v2.x(3)
            End If

            ' The outline must come before the fill, as for triangles: its nudged depth makes the
            ' fill's strict depth test leave it showing.
            DrawEllipse(rgbValues, bmpWidth, Sphr.buf(k).v.vcol, w, h, l, t, v1, v2, Sphr.buf(k).v.r, Sphr.buf(k).v.mtr, bufm)
            ' Fills need b True and a tcol other than the named Black, as for polygons.
            If Not Sphr.buf(k).v.tcol = System.Drawing.Color.Black And b = True Then
                FillEllipse(rgbValues, bmpWidth, Sphr.buf(k).v.tcol, w, h, l, t, v1, v2, Sphr.buf(k).v.r, Sphr.buf(k).v.mtr, bufm)
            End If


            If bfg Then
                psfg(k) = True
                psbuf(k) = CType(pos.Clone, Vector)
            End If
        Next

        ' Draw Line
        For k = 0 To Line.Count - 1

            ' Line objects get the same camera handling as polygons.
            Dim CameraMatBuf As New Matrix(4)
            If Line.buf(k).Local.bcmr Then
                CameraMatBuf = CameraMatBuf.UnitMat
            Else
                CameraMatBuf = Camera.Mat
                CameraMatBuf *= CameraMat
                Dim buf As Double
                CameraMatBuf = CameraMatBuf.InverseMat(buf)
            End If
            Dim CameraMatBufbuf As Matrix = CType(CameraMatBuf.Clone, Matrix)

            CameraMatBuf *= Line.buf(k).Local.Mat
            CameraMatBuf = CameraMatBuf.Homogeneous

            Dim CameraMatBufbuf2 As Matrix = CType(CameraMatBuf.Clone, Matrix)

            Dim CameraMatBufbuf3 As New Matrix(4)
            Dim buf1 As Double
            CameraMatBufbuf3 = CameraMatBufbuf2.InverseMat(buf1)
            CameraMatBufbuf3 = CameraMatBufbuf3.TransposedMat
            CameraMatBufbuf3 = CameraMatBufbuf3.Homogeneous

            ' Every segment is shaded with this vector as its normal, with component 0 set to 0.
            Dim n As New Vector(4, True)
            n.x(0) = 0

            Dim pos As Vector = CameraMatBuf.Pos
            Dim bfg As Boolean = CheckLabel(pos, w, h, l, t)

            ' 線の両端の点を求める
            Dim v1 As Vector
            Dim v2 As Vector

            For i = 0 To Line.buf(k).v.Length - 1
                v1 = CameraMatBuf * Line.buf(k).v(i).v(0)
                v1 = v1.Homogeneous

                v2 = CameraMatBuf * Line.buf(k).v(i).v(1)
                v2 = v2.Homogeneous

                ' 描画（無限のみ可）
                If Line.buf(k).Opt Then
                    ' With Opt set, a segment whose second end has the smaller component 3 is
                    ' drawn in a darker opaque color. Red and green are divided by 3 and blue by
                    ' 2, so (R, G, B) = (255, 120, 90) becomes (85, 40, 45).
                    If v2.x(3) < v1.x(3) Then
                        Dim tcl As Color = Line.buf(k).v(i).vcol
                        tcl = Color.FromArgb(255, CInt(tcl.R / 3), CInt(tcl.G / 3), CInt(tcl.B / 2))
                        DrawClippingLine(rgbValues, bmpWidth, tcl, n, w, h, l, t, v1, v2, Line.buf(k).v(i).mtr, CameraMatBufbuf)
                    Else
                        DrawClippingLine(rgbValues, bmpWidth, Line.buf(k).v(i).vcol, n, w, h, l, t, v1, v2, Line.buf(k).v(i).mtr, CameraMatBufbuf)
                    End If
                Else
                    DrawClippingLine(rgbValues, bmpWidth, Line.buf(k).v(i).vcol, n, w, h, l, t, v1, v2, Line.buf(k).v(i).mtr, CameraMatBufbuf)
                End If

            Next

            ' The anchor is stored after the line is drawn, but it was tested before.
            If bfg Then
                plsfg(k) = True
                plsbuf(k) = CType(pos.Clone, Vector)
            End If

        Next

        ' RGB値を元に戻す
        Runtime.InteropServices.Marshal.Copy(rgbValues, 0, address, sz)

        ' ロック解除
        bmp.UnlockBits(bmpData)

        ' Bmpを描画
        gPic.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)


        ' ラベルを描画
        For k = 0 To Poly.Count - 1
            ' Labels go onto gPic after the bitmap, so they sit over all geometry. Each uses the
            ' flag and anchor saved during its object's pass.
            If pysfg(k) Then
                DrawLabel(gPic, pysbuf(k), w, h, l, t, Poly.buf(k).Label)
            End If
        Next

        For k = 0 To Sphr.Count - 1
            If psfg(k) Then
                DrawLabel(gPic, psbuf(k), w, h, l, t, Sphr.buf(k).Label)
            End If
        Next

        For k = 0 To Line.Count - 1
            If plsfg(k) Then
                DrawLabel(gPic, plsbuf(k), w, h, l, t, Line.buf(k).Label)
            End If
        Next
    End Sub

End Class
End Namespace
