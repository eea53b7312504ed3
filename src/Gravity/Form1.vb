' Windows Forms window that builds a one-cube scene, renders it through Render3D into a new bitmap
' for PictureBox, and then animates it from Timer1. Form1_Load creates MC before calling Init.
' Init starts the timer only after r3d exists, so each tick can rotate the cube and light
' matrices, read MC's camera matrix and render again. PictureBox mouse events go straight to MC,
' whose state also drives DragLine's overlay. Init also writes a duplicate check of random numbers
' to RandomNumber.txt.
Namespace Gravity
Public Class Form1
    Public r3d As Render3D
    Public Poly1 As Polygon
    Public Camera As New Local
    Public MC As MouseCamera
    ''' <summary>
    ''' Base rates handed to MouseCamera at load; SetRate divides each by a quarter of an object's
    ''' distance, so these values apply unchanged at distance 4.
    ''' </summary>
    Public Const YR As Double = 0.1
    Public Const PR As Double = 0.1
    Public Const RR As Double = 0.1
    Public Const ZR As Double = 4.0
    Private Sub PictureBox_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox.MouseDown
        MC.MouseDown(sender, e)
    End Sub
    Private Sub PictureBox_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox.MouseMove
        MC.MouseMove(sender, e)
    End Sub
    Private Sub PictureBox_MouseUp(sender As Object, e As MouseEventArgs) Handles PictureBox.MouseUp
        MC.MouseUp(sender, e)
    End Sub
    ''' <summary>
    ''' Picks sphere i when b is true, otherwise polygon i, and rescales MC's four rates by that
    ''' object's distance from the camera.
    ''' </summary>
    Private Sub SetRate(i As Integer, b As Boolean)
        Dim m As New Matrix(4)
        If b Then
            Dim s As Sphere = r3d.Sphr.buf(i)
            m = m.UnitMat
            ' Camera locals are multiplied in queue order, then CameraMat; the inverse of that
            ' product is followed by the object's own locals.
            For k As Integer = 0 To r3d.Camera.lcl.Count - 1
                m *= r3d.Camera.lcl.buf(k)
            Next
            m *= r3d.CameraMat
            Dim d As Double
            m = m.InverseMat(d)
            For k As Integer = 0 To s.Local.lcl.Count - 1
                m *= s.Local.lcl.buf(k)
            Next
        Else
            Dim p As Polygon = r3d.Poly.buf(i)
            m = m.UnitMat
            For k As Integer = 0 To r3d.Camera.lcl.Count - 1
                m *= r3d.Camera.lcl.buf(k)
            Next
            m *= r3d.CameraMat
            Dim d As Double
            m = m.InverseMat(d)
            For k As Integer = 0 To p.Local.lcl.Count - 1
                m *= p.Local.lcl.buf(k)
            Next
        End If
        ' Transforming the origin through m places the object's origin relative to the camera, and
        ' Abs gives its distance. Example: a = 8 gives YawRate = 0.1 / 2 = 0.05 and ZoomRate =
        ' 2.0; a = 0 makes every rate infinite.
        Dim org As New Vector(4, True)
        org = org.ZeroVec
        org = m * org
        Dim a As Double = org.Abs
        MC.YawRate = YR / (a / 4.0)
        MC.PitchRate = PR / (a / 4.0)
        MC.RollRate = RR / (a / 4.0)
        MC.ZoomRate = ZR / (a / 4.0)
    End Sub
    ''' <summary>
    ''' Fills p with 12 triangles forming a cube of half-size r centred on the origin, each with the
    ''' same colours and its own clone of mtr; ReDim discards whatever p held.
    ''' </summary>
    Private Sub SetCube(ByRef p() As Triangle, vcol As Color, tcol As Color, r As Double, mtr As Material)
        Dim vi As Integer = 7
        Dim pi As Integer = 11
        ' Corner i has x = r when bit 2 of i is clear, y = r when bit 1 is clear and z = r when
        ' bit 0 is clear; only elements 1 to 3 are set.
        Dim v(vi) As Vector
        For i As Integer = 0 To vi
            v(i) = New Vector(4, True)
        Next
        v(0).x(1) = r
        v(0).x(2) = r
        v(0).x(3) = r
        v(1).x(1) = r
        v(1).x(2) = r
        v(1).x(3) = -r
        v(2).x(1) = r
        v(2).x(2) = -r
        v(2).x(3) = r
        v(3).x(1) = r
        v(3).x(2) = -r
        v(3).x(3) = -r
        v(4).x(1) = -r
        v(4).x(2) = r
        v(4).x(3) = r
        v(5).x(1) = -r
        v(5).x(2) = r
        v(5).x(3) = -r
        v(6).x(1) = -r
        v(6).x(2) = -r
        v(6).x(3) = r
        v(7).x(1) = -r
        v(7).x(2) = -r
        v(7).x(3) = -r
        ReDim p(pi)
        For i As Integer = 0 To pi
            p(i) = New Triangle
            For vv As Integer = 0 To 2
                p(i).v(vv) = New Vector(4, True)
            Next
            p(i).vcol = vcol
            p(i).tcol = tcol
            p(i).mtr = CType(mtr.Clone(), Material)
        Next
        ' Two triangles per face, in pairs: x = +r, y = +r, z = +r, x = -r, y = -r, z = -r.
        p(0).v(0) = v(0)
        p(0).v(1) = v(3)
        p(0).v(2) = v(1)
        p(1).v(0) = v(0)
        p(1).v(1) = v(2)
        p(1).v(2) = v(3)
        p(2).v(0) = v(0)
        p(2).v(1) = v(5)
        p(2).v(2) = v(4)
        p(3).v(0) = v(0)
        p(3).v(1) = v(1)
        p(3).v(2) = v(5)
        p(4).v(0) = v(4)
        p(4).v(1) = v(2)
        p(4).v(2) = v(0)
        p(5).v(0) = v(4)
        p(5).v(1) = v(6)
        p(5).v(2) = v(2)
        p(6).v(0) = v(5)
        p(6).v(1) = v(6)
        p(6).v(2) = v(4)
        p(7).v(0) = v(5)
        p(7).v(1) = v(7)
        p(7).v(2) = v(6)
        p(8).v(0) = v(3)
        p(8).v(1) = v(6)
        p(8).v(2) = v(7)
        p(9).v(0) = v(3)
        p(9).v(1) = v(2)
        p(9).v(2) = v(6)
        p(10).v(0) = v(1)
        p(10).v(1) = v(7)
        p(10).v(2) = v(5)
        p(11).v(0) = v(1)
        p(11).v(1) = v(3)
        p(11).v(2) = v(7)
    End Sub
    ''' <summary>
    ''' While MC.bd is set, draws a blue line from the picture centre to MC.bm; UpdateFrame calls
    ''' this after rendering so the line sits on top.
    ''' </summary>
    Private Sub DragLine(ByVal gPic As Graphics)
        If MC.bd Then
            Dim po As Point = New Point(CInt(PictureBox.Width / 2.0), CInt(PictureBox.Height / 2.0))
            gPic.DrawLine(Pens.Blue, po.X, po.Y, MC.bm.X, MC.bm.Y)
        End If
    End Sub
    ''' <summary>
    ''' Only unhooks itself, balancing the AddHandler in Form1_Load.
    ''' </summary>
    Private Sub Application_ApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler Application.ApplicationExit, AddressOf Application_ApplicationExit
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler Application.ApplicationExit, AddressOf Application_ApplicationExit
        Dim m As New Matrix(4)
        m = m.UnitMat
        MC = New MouseCamera(m, PictureBox.Width, PictureBox.Height, YR, PR, RR, ZR)
        Init(True)
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        UpdateFrame()
    End Sub
    Private Sub Init(sw As Boolean)
        'ビットマップとグラフィックスの初期化
        Dim map As New Bitmap(PictureBox.Width, PictureBox.Height)
        Dim gr As Graphics = Graphics.FromImage(map)
        Dim mr As New MyRandom

        ' Rnd holds RandomMax + 1 = 100,001 values; Ovlp stores each duplicate as an index pair in
        ' consecutive slots, with room for 25,000 pairs.
        Const RandomMax As Integer = 100000
        Dim Rnd(RandomMax) As Double
        Dim OvlpMax As Integer = RandomMax \ 2
        Dim Ovlp(OvlpMax) As Integer
        Dim ovlpCnt As Integer = 0
        For i As Integer = 0 To Rnd.Length - 1
            Rnd(i) = mr.DoubleXORSRandom
        Next
        ' Each pair i < j is compared once, about 5 billion comparisons, so loading waits on this
        ' loop; the lower index is recorded first.
        For i As Integer = 0 To Rnd.Length - 2
            For j As Integer = i + 1 To Rnd.Length - 1
                If Rnd(i) = Rnd(j) Then
                    Ovlp(ovlpCnt * 2 + 0) = i
                    Ovlp(ovlpCnt * 2 + 1) = j
                    ovlpCnt = ovlpCnt + 1
                End If
            Next
        Next
        Dim fileName As String = "RandomNumber.txt"
        Dim shiftJis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift-JIS")

        ' The file is overwritten: every value one per line, a blank line, then each pair as "i ,
        ' j".
        Dim sw1 As New IO.StreamWriter(fileName, False, shiftJis)
        For i As Integer = 0 To Rnd.Length - 1
            sw1.WriteLine(Rnd(i))
        Next
        sw1.WriteLine()
        For i As Integer = 0 To ovlpCnt - 1
            sw1.WriteLine(String.Format("{0} , {1}", Ovlp(i * 2 + 0), Ovlp(i * 2 + 1)))
        Next
        sw1.Close()

        Dim str As String = ""
        str = str & "Programed by ELSAREN" & vbCrLf
        str = str & String.Format("重複= {0}", ovlpCnt) & vbCrLf
        TextBox.Text = str
        ' The Local named light holds one matrix with element (3,0) at -12 and becomes Render3D's
        ' first argument.
        Dim m As New Matrix(4)
        Dim wld As New Local
        Dim cam As New Local
        Dim light As New Local
        m = m.UnitMat
        m.x(3).x(0) = -12.0
        light.lcl.Enqueue(m)

        Dim pmtr As New Material(0.25, 0.8)
        Dim p(0) As Triangle
        SetCube(p, Color.Blue, Color.Cyan, 1, pmtr)


        m = m.UnitMat
        m.x(3).x(0) = 4.0
        wld.lcl.Enqueue(m)
        Poly1 = New Polygon(wld, p, 1, 8)


        ' cam queues three matrices, with (3,0) at 4, then 3, then identity, and goes to the Light
        ' constructor.
        m = m.UnitMat
        m.x(3).x(0) = 4.0
        cam.lcl.Enqueue(m)
        m = m.UnitMat
        m.x(3).x(0) = 3.0
        cam.lcl.Enqueue(m)
        m = m.UnitMat
        cam.lcl.Enqueue(m)
        Dim lp As New Vector(4, True)
        lp.x(0) = 1.0
        lp.x(1) = 4.0
        lp.x(2) = 2.0
        lp.x(3) = 0.0
        Dim latt(2) As Double
        latt(0) = 0.0
        latt(1) = 0.0
        latt(2) = 0.1

        Dim lpd As New Vector(4, True)
        lpd.x(0) = 1.0
        lpd.x(1) = 1.0
        lpd.x(2) = -1.0
        lpd.x(3) = 1.0

        Dim lgt As New Light(Color.FromArgb(255, 32, 32, 32), Color.White, cam, latt, Color.FromArgb(255, 64, 64, 64), lpd, True)

        Dim q As New MyQueue(Of Polygon)
        q.Enqueue(Poly1)

        r3d = New Render3D(light, q, 1, 8, lgt)
        r3d.Render(gr, map, 300, 300, 180, 180, True)


        ' Timer1 starts last so the first tick finds r3d already built.
        gr.Dispose()
        PictureBox.Image = map

        Timer1.Start()

    End Sub
    ''' <summary>
    ''' Each tick turns the cube by 1 degree about UnitVec(2) and 0.5 degree about UnitVec(1), and
    ''' the light's first local by 10 degrees about each, then renders into a new bitmap.
    ''' </summary>
    Private Sub UpdateFrame()
        'ビットマップとグラフィックスの初期化
        Dim map As New Bitmap(PictureBox.Width, PictureBox.Height)
        Dim gr As Graphics = Graphics.FromImage(map)
        Dim m As New Matrix(4)
        Dim y As New Vector(4, True)
        y = y.UnitVec(1)
        Dim x As New Vector(4, True)
        x = x.UnitVec(2)

        Dim qn As New Quaternion
        ' The product is built on a clone and a clone is stored back, so the queue entry and m
        ' stay separate objects.
        m = CType(r3d.Poly.buf(0).Local.lcl.buf(0).Clone, Matrix)
        m *= qn.RotAxis(x, Math.PI / 180.0).Rot
        m *= qn.RotAxis(y, Math.PI / 360.0).Rot
        r3d.Poly.buf(0).Local.lcl.buf(0) = CType(m.Clone, Matrix)

        m = CType(r3d.lgt.px.lcl.buf(0).Clone, Matrix)
        m *= qn.RotAxis(y, Math.PI / 18.0).Rot
        m *= qn.RotAxis(x, Math.PI / 18.0).Rot
        r3d.lgt.px.lcl.buf(0) = CType(m.Clone, Matrix)
        ' MC advances first so CameraMat copies this tick's camera before rendering.
        MC.UpdateFrame3()
        r3d.CameraMat = CType(MC.m.Clone, Matrix)
        r3d.Render(gr, map, 300, 300, 180, 180, True)


        DragLine(gr)


        gr.Dispose()
        ' The previous frame's bitmap is released before the new one takes its place.
        If PictureBox.Image IsNot Nothing Then PictureBox.Image.Dispose()
        PictureBox.Image = map
    End Sub

End Class
End Namespace
