<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 on its own message loop, as the application does, in a fresh working directory.
''' </summary>
Public Class RunningForm1
    Implements IDisposable

    ''' <summary>
    ''' The constructor makes this random folder the current directory before Form1 starts, and the
    ''' load test reads RandomNumber.txt from it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public Form As Form1
    Private ReadOnly ui As Thread
    ''' <summary>
    ''' Set on the first Shown or on a startup exception, so the constructor's wait ends either way.
    ''' </summary>
    Private ReadOnly loaded As New ManualResetEvent(False)

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' CurrentDirectory is process-wide, which matches the assembly attribute that runs tests
        ' one at a time.
        Environment.CurrentDirectory = Dir
        Dim failure As Exception = Nothing
        ' Form1 is created and run on this thread, so it owns the window and all later access goes
        ' through Invoke.
        ui = New Thread(Sub()
                            Try
                                Form = New Form1()
                                AddHandler Form.Shown, Sub() loaded.Set()
                                Application.Run(Form)
                            Catch ex As Exception
                                failure = ex
                                loaded.Set()
                            End Try
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' If nothing signals for two minutes, the constructor returns anyway and Form can still be
        ' unset.
        loaded.WaitOne(TimeSpan.FromMinutes(2))
        If failure IsNot Nothing Then Throw New InvalidOperationException("Form1 did not start", failure)
    End Sub

    Public Function OnUi(Of T)(f As Func(Of T)) As T
        ' Invoke runs f on the ui thread, waits for it, and returns its result as Object; an
        ' exception thrown inside f is raised here.
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub OnUi(a As Action)
        Form.Invoke(a)
    End Sub

    Public Function Picture() As Bitmap
        ' The copy belongs to the test, so it stays readable after the form replaces and releases
        ' the image it showed.
        Return OnUi(Function() New Bitmap(Form.PictureBox.Image))
    End Function

    ''' <summary>
    ''' Raises a mouse event on the PictureBox, which Form1's handlers pass to MC.
    ''' </summary>
    Public Sub Mouse(name As String, b As MouseButtons, x As Integer, y As Integer)
        ' Finds the protected Control method by name and calls it on the ui thread with one click
        ' and no wheel delta, in place of real input.
        Dim m As MethodInfo = GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        OnUi(Function() m.Invoke(Form.PictureBox, {New MouseEventArgs(b, 1, x, y, 0)}))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form makes Application.Run return; Join then waits for the ui thread to end.
        OnUi(Sub() Form.Close())
        ui.Join()
    End Sub
End Class

''' <summary>
''' Every test here shares one RunningForm1, so a test that moves the camera puts it back at the
''' end.
''' </summary>
Public Class Form1Tests
    Implements IClassFixture(Of RunningForm1)

    Private ReadOnly app As RunningForm1

    Public Sub New(f As RunningForm1)
        app = f
    End Sub

    <Fact>
    Public Sub LoadShowsTheRandomCheckAndWritesItsFile()
        Dim lines() As String = app.OnUi(Function() app.Form.TextBox.Lines)
        Assert.Equal("Programed by ELSAREN", lines(0))
        Assert.StartsWith("重複= ", lines(1))
        ' Skips the four-character prefix, leaving the count n.
        Dim n As Integer = CInt(lines(1).Substring(4))

        Dim file() As String = IO.File.ReadAllLines(Path.Combine(app.Dir, "RandomNumber.txt"), Text.Encoding.GetEncoding("Shift-JIS"))
        Assert.Equal(100001 + 1 + n, file.Length)
        For i As Integer = 0 To 100000
            Dim d As Double = Double.Parse(file(i))
            Assert.InRange(d, -1.0, 1.0)
        Next
        Assert.Equal("", file(100001))
        For i As Integer = 100002 To file.Length - 1
            Assert.Matches("^\d+ , \d+$", file(i))
        Next
    End Sub

    <Fact>
    Public Sub PictureShowsAShadedCyanCubeWithBlueEdgesThatTurns()
        Thread.Sleep(300)
        Dim before As Bitmap = app.Picture()
        Dim cyan As New HashSet(Of Integer)
        Dim blue As Integer = 0
        For y As Integer = 0 To before.Height - 1
            For x As Integer = 0 To before.Width - 1
                Dim c As Color = before.GetPixel(x, y)
                ' Pure blue marks edges, and more than three distinct cyan values means the faces
                ' are shaded.
                If c.R = 0 And c.G = 0 And c.B > 0 Then blue += 1
                If c.R = 0 And c.G > 0 And c.B > 0 Then cyan.Add(c.ToArgb)
                Assert.True(c.R = 0, "only black, cyan and blue")
            Next
        Next
        Assert.True(blue > 20, "blue edges")
        Assert.True(cyan.Count > 3, "shaded cyan faces")
        ' Untouched pixels stay transparent over the black PictureBox.
        Assert.Equal(0, before.GetPixel(5, 5).ToArgb)

        Dim shown As Image = app.OnUi(Function() app.Form.PictureBox.Image)
        ' After the wait a new frame is shown; reading Width of the released image then throws
        ' ArgumentException.
        Thread.Sleep(500)
        ' The frame that was shown has been replaced and released.
        Assert.Throws(Of ArgumentException)(Function() shown.Width)
        Dim after As Bitmap = app.Picture()
        Dim changed As Integer = 0
        For y As Integer = 0 To after.Height - 1
            For x As Integer = 0 To after.Width - 1
                If after.GetPixel(x, y) <> before.GetPixel(x, y) Then changed += 1
            Next
        Next
        Assert.True(changed > 50, "the cube turns")
    End Sub

    <Fact>
    Public Sub DragSteersTheCameraAndDrawsALineToTheCursor()
        ' A clone, so start keeps the old camera while MC.m changes.
        Dim start As Matrix = app.OnUi(Function() CType(app.Form.MC.m.Clone, Matrix))
        Dim cx As Integer = app.OnUi(Function() app.Form.PictureBox.Width \ 2)
        Dim cy As Integer = app.OnUi(Function() app.Form.PictureBox.Height \ 2)
        ' Left: yaw and pitch turn the camera in place.
        app.Mouse("OnMouseDown", MouseButtons.Left, cx + 20, cy + 20)
        app.Mouse("OnMouseMove", MouseButtons.Left, cx + 100, cy)
        Thread.Sleep(400)
        Dim pic As Bitmap = app.Picture()
        ' Ten points from cx + 5 to cx + 95 on the row from the centre to the cursor must each be
        ' exactly blue.
        For x As Integer = cx + 5 To cx + 95 Step 10
            Assert.Equal(Color.Blue.ToArgb, pic.GetPixel(x, cy).ToArgb)
        Next
        app.Mouse("OnMouseUp", MouseButtons.Left, cx + 100, cy)
        Dim m As Matrix = app.OnUi(Function() CType(app.Form.MC.m.Clone, Matrix))
        Assert.False(app.OnUi(Function() app.Form.MC.bd))
        Assert.NotEqual(start, m)
        ' Pos is column 0, the translation, so a changed matrix with the same Pos means the camera
        ' turned in place.
        Assert.Equal(start.Pos, m.Pos)

        ' Right, below the centre: roll, and a move along the view axis.
        app.Mouse("OnMouseDown", MouseButtons.Right, cx, cy + 100)
        Thread.Sleep(400)
        app.Mouse("OnMouseUp", MouseButtons.Right, cx, cy + 100)
        Dim m2 As Matrix = app.OnUi(Function() CType(app.Form.MC.m.Clone, Matrix))
        ' Pos is homogeneous, so subtraction and Abs use components 1 to 3, which gives the
        ' distance between the two positions.
        Assert.True((m2.Pos - m.Pos).Abs > 0.5)

        ' Middle, right of the centre: a pan that keeps the facing.
        app.Mouse("OnMouseDown", MouseButtons.Middle, cx + 100, cy)
        Thread.Sleep(400)
        app.Mouse("OnMouseUp", MouseButtons.Middle, cx + 100, cy)
        Dim m3 As Matrix = app.OnUi(Function() CType(app.Form.MC.m.Clone, Matrix))
        Assert.True((m3.Pos - m2.Pos).Abs > 0.5)
        ' Equal rows and columns 1 to 3 mean the orientation is unchanged and the drag only moved
        ' the camera.
        For i As Integer = 1 To 3
            For j As Integer = 1 To 3
                Assert.Equal(m2.x(i).x(j), m3.x(i).x(j))
            Next
        Next
        ' Puts the camera back for the other tests that share the fixture.
        app.OnUi(Sub() app.Form.MC.m = start)
    End Sub
End Class
