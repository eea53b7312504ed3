''' <summary>
''' Checks the Euler and RngKt steppers on two equal masses built by Bodies, and checks a Planet
''' built from orbital elements. Each stepper test builds fresh bodies, passes the array to Init,
''' calls UpdateFrame and then reads the same MassPoint objects back, so the steppers must update
''' those bodies in place. Approach holds the shared free-fall expectations: a shrinking gap, finite
''' values, opposite velocities on component 0 and no drift on component 1.
''' </summary>
Public Class SimulationTests
    ''' <summary>
    ''' Two earth masses at rest, 2E7 m apart on axis 0.
    ''' </summary>
    Private Shared Function Bodies(n As Integer) As MassPoint()
        ' Index 0 starts at -1E7 and index 1 at +1E7 on component 0. n only sets the vector
        ' length, so n = 2 and n = 3 give the same physical setup.
        Dim r(1) As MassPoint
        For i As Integer = 0 To 1
            Dim x As New Vector(n)
            x.x(0) = If(i = 0, -1.0E+7, 1.0E+7)
            r(i) = New MassPoint(x, New Vector(n), 5.97E+24, 6.4E+6)
        Next
        Return r
    End Function

    Private Shared Sub Approach(mp() As MassPoint, stepFrame As Action)
        ' d is measured before each step, so each of the three steps must shrink the gap on its
        ' own, not just all three together.
        For s As Integer = 1 To 3
            Dim d As Double = (mp(1).x - mp(0).x).Abs
            stepFrame()
            Assert.True((mp(1).x - mp(0).x).Abs < d, "closer each step")
        Next
        For Each p As MassPoint In mp
            For i As Integer = 0 To p.x.x.Length - 1
                ' Any NaN or infinity in x, or any NaN in v, fails the test, which catches a step
                ' that blew up.
                Assert.False(Double.IsNaN(p.x.x(i)) Or Double.IsInfinity(p.x.x(i)) Or Double.IsNaN(p.v.x(i)))
            Next
        Next
        ' Body 0 starts on the negative side, so moving toward body 1 means positive v on
        ' component 0; body 1 moves the opposite way.
        Assert.True(mp(0).v.x(0) > 0 And mp(1).v.x(0) < 0)
        Assert.Equal(0.0, mp(0).v.x(1))
    End Sub

    <Theory>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub EulerAndRungeKuttaPullBodiesAtRestTogether(n As Integer)
        Dim e As New Euler
        Dim mp() As MassPoint = Bodies(n)
        e.Init(mp, 10)
        Approach(mp, AddressOf e.UpdateFrame)

        Dim rk As New RngKt
        ' Euler already moved the first array in place, so the RngKt run needs new bodies.
        mp = Bodies(n)
        rk.Init(mp, 10)
        Approach(mp, AddressOf rk.UpdateFrame)
    End Sub

    <Fact>
    Public Sub CoincidentBodiesPullNeitherWay()
        For Each stepper As String In {"Euler", "RngKt"}
            Dim mp() As MassPoint = Bodies(3)
            ' Cloning gives a separate vector with equal values instead of a shared reference, so
            ' the separation is exactly zero.
            mp(1).x = CType(mp(0).x.Clone, Vector)
            If stepper = "Euler" Then
                Dim e As New Euler
                e.Init(mp, 10)
                e.UpdateFrame()
            Else
                Dim rk As New RngKt
                rk.Init(mp, 10)
                rk.UpdateFrame()
            End If
            ' With zero separation there must be zero pull: both bodies stay at -1E7 with zero v
            ' and no NaN.
            For Each p As MassPoint In mp
                Assert.Equal(-1.0E+7, p.x.x(0))
                Assert.Equal(New Vector(3), p.v)
            Next
        Next
    End Sub

    <Fact>
    Public Sub RungeKuttaDragSlowsEveryBody()
        ' Gravity off, drag on: both bodies move alike at 0.001 c and lose speed alike.
        Dim mp() As MassPoint = Bodies(3)
        For Each p As MassPoint In mp
            p.v.x(1) = 0.001
        Next
        Dim start As MassPoint = CType(mp(1).Clone, MassPoint)
        Dim rk As New RngKt
        rk.Init(mp, 10)
        rk.swa = False
        rk.swc = True
        ' c holds one value per body; here each value is that body's mass with the sign flipped.
        rk.c = {-mp(0).mass, -mp(1).mass}
        rk.UpdateFrame()
        ' The range 0 to 0.000999 requires a loss of speed without a reversal of direction.
        Assert.InRange(mp(1).v.x(1), 0.0, 0.000999)
        Assert.Equal(mp(0).v.x(1), mp(1).v.x(1))
        ' A clone taken before the step keeps the start.
        Assert.Equal(0.001, start.v.x(1))
        Assert.Equal(0.0, start.x.x(1))
    End Sub

    <Fact>
    Public Sub PlanetLiesOnItsKeplerOrbit()
        Const AU As Double = 1.495978707E+11
        Const C As Double = 299792458.0
        For Each day As Double In {0, 100, 250}
            Dim earth As New Planet(3, day, Date.Today, 1.0, 0.0167, 100.46, 0.9856, 0, 0, 0, 348.7, 7.0, 102.9, 5.97E+24, 6.4E+6, 1, C)
            ' The distance must lie between AU·(1−e) and AU·(1+e), with e = 0.0167.
            Assert.InRange(earth.x0.Abs, AU * (1 - 0.0167), AU * (1 + 0.0167))
            ' The test treats v0 as a fraction of C, so multiplying by C gives m/s, expected
            ' between 29 and 30.6 km/s.
            Assert.InRange(earth.v0.Abs * C, 29000.0, 30600.0)
            ' The cosine between x0 and v0 must round to 0.0 at one decimal, so its size must stay
            ' below 0.05; for e = 0.0167 the true value is at most about 0.017.
            Assert.Equal(0.0, earth.x0.Dot(earth.v0) / earth.x0.Abs / earth.v0.Abs, 1)
        Next
        ' Passing 0 as the first argument, with the same elements, gives zero x0 and v0.
        Dim sun As New Planet(0, 100, Date.Today, 1.0, 0.0167, 100.46, 0.9856, 0, 0, 0, 348.7, 7.0, 102.9, 1.989E+30, 7.0E+8, 1, C)
        Assert.Equal(New Vector(3), sun.x0)
        Assert.Equal(New Vector(3), sun.v0)
    End Sub
End Class
