' Turns mouse drags into camera moves on a 4-by-4 Matrix. The mouse handlers only record state: a
' left, right or middle press sets bd and stores the event in bm, moves refresh bm while bd holds,
' and a release clears bd. Once per frame the caller runs UpdateFrame, UpdateFrame2 or
' UpdateFrame3. That call measures the cursor's offset from the centre of a Width by Height area
' and, by the held button, yaws and pitches, rolls with speed or zoom, or moves sideways. The
' offset is read again every frame, so a cursor held still off centre keeps the camera turning or
' moving at a steady rate.
Namespace Gravity
    Public Class MouseCamera
        Implements ICloneable
        Public m As Matrix
        ''' <summary>
        ''' Per-frame multipliers. At a rate of 1, a cursor at the right edge (offset Width/2) gives
        ''' (Width/2) / Width * π = π/2 radians per frame, and ZoomRate 1 gives a step of 0.5.
        ''' </summary>
        Public YawRate As Double = 1
        Public PitchRate As Double = 1
        Public RollRate As Double = 1
        Public ZoomRate As Double = 1
        ''' <summary>
        ''' Every offset is divided by these, so both must be set non-zero before any drag is
        ''' handled.
        ''' </summary>
        Public Width As Integer = 0, Height As Integer = 0
        ''' <summary>
        ''' Set by a right drag in RollAndAccel and applied by UpdateFrame on every frame, whether a
        ''' button is held or not, until another right drag changes it. UpdateFrame2 and
        ''' UpdateFrame3 never read it.
        ''' </summary>
        Public Accel As Double = 0
        ''' <summary>
        ''' Releasing any of the three buttons clears it, even when a different one started the
        ''' drag.
        ''' </summary>
        Public bd As Boolean = False
        ''' <summary>
        ''' Starts with no button, so an update before the first press does nothing.
        ''' </summary>
        Public bm As New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0)

        Public Sub New()
            m = New Matrix(4)
        End Sub

        Public Sub New(ByVal pm As Matrix, ByVal w As Integer, ByVal h As Integer)
            m = pm.Clone
            Width = w
            Height = h
        End Sub

        Public Sub New(ByVal pm As Matrix, ByVal w As Integer, ByVal h As Integer, ByVal y As Double, ByVal p As Double, ByVal r As Double, ByVal z As Double)
            m = pm.Clone
            Width = w
            Height = h
            YawRate = y
            PitchRate = p
            RollRate = r
            ZoomRate = z
        End Sub

        ''' <summary>
        ''' Accel is not copied, so the clone starts with no forward speed, and bm refers to the
        ''' same event object.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim tmp As New MouseCamera
            tmp.m = m.Clone
            tmp.YawRate = YawRate
            tmp.PitchRate = PitchRate
            tmp.RollRate = RollRate
            tmp.ZoomRate = ZoomRate
            tmp.Width = Width
            tmp.Height = Height
            tmp.bd = bd
            tmp.bm = bm
            Return tmp
        End Function

        ''' <summary>
        ''' Other buttons, such as side buttons, neither start a drag nor replace bm.
        ''' </summary>
        Public Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Or e.Button = Windows.Forms.MouseButtons.Middle Then
                bd = True
                bm = e
            End If
        End Sub

        ''' <summary>
        ''' Only the latest position is kept. If its Button matches none of the three single
        ''' buttons, as when two are held, the update methods skip the drag action that frame.
        ''' </summary>
        Public Sub MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            If bd Then bm = e
        End Sub

        Public Sub MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Or e.Button = Windows.Forms.MouseButtons.Middle Then bd = False
        End Sub

        ''' <summary>
        ''' The held button picks the drag action first. Then the camera moves along axis 3 by Accel
        ''' * ZoomRate, so a speed set by an earlier right drag continues after release. Example:
        ''' Accel 0.25 with ZoomRate 2 gives 0.5 per frame.
        ''' </summary>
        Public Sub UpdateFrame()
            If bd Then
                If bm.Button = Windows.Forms.MouseButtons.Left Then
                    YawAndPitch(bm)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Right Then
                    RollAndAccel(bm)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Middle Then
                    Translate(bm)
                End If
            End If

            Dim ud = Accel * ZoomRate
            Dim direction As New Vector(4, True)
            direction = direction.ZeroVec
            direction.x(3) = ud
            Dim tmp As Matrix
            tmp = m.Clone
            ' The copy has entries x(1..3).x(0) cleared, so only the rest of the matrix turns the
            ' step. The turned step is then added into those same three entries of m.
            tmp.x(1).x(0) = 0
            tmp.x(2).x(0) = 0
            tmp.x(3).x(0) = 0

            direction = tmp * direction
            m.x(1).x(0) += direction.x(1)
            m.x(2).x(0) += direction.x(2)
            m.x(3).x(0) += direction.x(3)

        End Sub

        ''' <summary>
        ''' Edits cmr.lcl.buf, not m. Left and middle drags change buf(a). A right drag passes a + 1
        ''' so that RollAndZoom2 rolls buf(a) and zooms buf(a + 1). min is the closest that zoom
        ''' entry may come to zero.
        ''' </summary>
        Public Sub UpdateFrame2(ByRef cmr As Local, ByVal a As Integer, ByVal min As Double)
            If bd Then
                If bm.Button = Windows.Forms.MouseButtons.Left Then
                    YawAndPitch2(bm, cmr, a)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Right Then
                    RollAndZoom2(bm, cmr, a + 1, min)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Middle Then
                    Translate2(bm, cmr, a)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same dispatch as UpdateFrame but with no Accel step, so a right drag zooms only while
        ''' held.
        ''' </summary>
        Public Sub UpdateFrame3()
            If bd Then
                If bm.Button = Windows.Forms.MouseButtons.Left Then
                    YawAndPitch3(bm)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Right Then
                    RollAndZoom3(bm)
                ElseIf bm.Button = Windows.Forms.MouseButtons.Middle Then
                    Translate3(bm)
                End If
            End If
        End Sub

        Public Sub YawAndPitch(ByVal e As System.Windows.Forms.MouseEventArgs)
            ' The offset is stored in a Point, so with an odd Width or Height the half-pixel
            ' result is rounded to a whole number.
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            ' Example: Width 800 and the cursor at x 600 give an offset of 200, so y = 200 / 800 *
            ' π = π/4 per frame at YawRate 1.
            Dim y As Double = (d.X(0) / Width * Math.PI) * YawRate
            Dim p As Double = (d.X(1) / Height * Math.PI) * PitchRate
            ' The ±π clamp only acts when a rate exceeds 2 or the cursor is dragged past the
            ' area's edge.
            If y > Math.PI Then
                y = Math.PI
            ElseIf y < -Math.PI Then
                y = -Math.PI
            End If
            If p > Math.PI Then
                p = Math.PI
            ElseIf p < -Math.PI Then
                p = -Math.PI
            End If

            Dim axis1, axis2 As New Vector(4, True)
            axis1 = axis1.UnitVec(1)
            axis2 = axis2.UnitVec(2)
            ' Yaw about axis 2 is multiplied onto m before pitch about axis 1. Swapping the two
            ' lines changes the result when both angles are non-zero.
            m *= m.RotAxisMat(axis2, y)
            m *= m.RotAxisMat(axis1, p)
        End Sub

        Public Sub RollAndAccel(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim r As Double = d.X(0) / Width * Math.PI * RollRate
            If r > Math.PI Then
                r = Math.PI
            ElseIf r < -Math.PI Then
                r = -Math.PI
            End If

            ' Speed is the vertical offset over Height, about -0.5 to 0.5 inside the area. It is
            ' positive below the centre and is kept after release.
            Accel = d.X(1) / Height

            Dim axis As New Vector(4, True)
            axis = axis.UnitVec(3)
            m *= m.RotAxisMat(axis, r)
        End Sub

        Public Sub Translate(ByVal e As System.Windows.Forms.MouseEventArgs)
            ' Y is negated so that a cursor above the centre gives a positive py.
            Dim pt As New Point(e.Location.X - Width / 2.0, 0 - e.Location.Y + Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim px As Double = d.X(0) / Width * ZoomRate
            Dim py As Double = d.X(1) / Height * ZoomRate

            Dim direction As New Vector(4, True)
            direction = direction.ZeroVec
            direction.X(1) = px
            direction.X(2) = py
            Dim tmp As Matrix
            tmp = m.Clone
            tmp.x(1).x(0) = 0
            tmp.x(2).x(0) = 0
            tmp.x(3).x(0) = 0

            direction = tmp * direction
            m.x(1).x(0) += direction.x(1)
            m.x(2).x(0) += direction.x(2)
            m.x(3).x(0) += direction.x(3)
        End Sub

        Public Sub YawAndPitch2(ByVal e As System.Windows.Forms.MouseEventArgs, ByRef cmr As Local, ByVal a As Integer)
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim y As Double = (d.X(0) / Width * Math.PI) * YawRate
            Dim p As Double = (d.X(1) / Height * Math.PI) * PitchRate
            If y > Math.PI Then
                y = Math.PI
            ElseIf y < -Math.PI Then
                y = -Math.PI
            End If
            If p > Math.PI Then
                p = Math.PI
            ElseIf p < -Math.PI Then
                p = -Math.PI
            End If

            Dim axis1, axis2 As New Vector(4, True)
            axis1 = axis1.UnitVec(1)
            axis2 = axis2.UnitVec(2)
            ' Angles are negated and applied to the Local's matrix. m only supplies RotAxisMat and
            ' is not assigned here.
            cmr.lcl.buf(a) *= m.RotAxisMat(axis2, -y)
            cmr.lcl.buf(a) *= m.RotAxisMat(axis1, -p)
        End Sub

        Public Sub RollAndZoom2(ByVal e As System.Windows.Forms.MouseEventArgs, ByRef cmr As Local, ByVal a As Integer, ByVal min As Double)
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim r As Double = d.X(0) / Width * Math.PI * RollRate
            If r > Math.PI Then
                r = Math.PI
            ElseIf r < -Math.PI Then
                r = -Math.PI
            End If
            Dim f As Double = d.X(1) / Height * ZoomRate

            Dim axis As New Vector(4, True)
            axis = axis.UnitVec(3)
            ' a - 1 is the index UpdateFrame2 received, so the roll lands on that matrix while the
            ' zoom below changes the next one.
            cmr.lcl.buf(a - 1) *= m.RotAxisMat(axis, -r)

            ' The zoom entry is kept at or below -min. Example: min 2, entry -3 and f 1.5 give
            ' -1.5, which is above -2, so the entry is set to -2.
            cmr.lcl.buf(a).x(3).x(0) += f
            If -min < cmr.lcl.buf(a).x(3).x(0) Then
                cmr.lcl.buf(a).x(3).x(0) = -min
            End If
        End Sub

        Public Sub Translate2(ByVal e As System.Windows.Forms.MouseEventArgs, ByRef cmr As Local, ByVal a As Integer)
            Dim pt As New Point(e.Location.X - Width / 2.0, 0 - e.Location.Y + Height / 2.0)
            Dim direction As New Vector(4, True)
            direction = direction.ZeroVec
            direction.X(1) = pt.X / Width * ZoomRate
            direction.X(2) = pt.Y / Height * ZoomRate
            Dim tmp As Matrix
            tmp = cmr.lcl.buf(a).Clone
            tmp.x(1).x(0) = 0
            tmp.x(2).x(0) = 0
            tmp.x(3).x(0) = 0

            ' The offset is subtracted, the opposite of Translate3, as YawAndPitch2 turns the
            ' opposite way to YawAndPitch3. The camera moves to the side opposite the cursor, so
            ' the scene follows it.
            direction = tmp * direction
            cmr.lcl.buf(a).x(1).x(0) -= direction.x(1)
            cmr.lcl.buf(a).x(2).x(0) -= direction.x(2)
            cmr.lcl.buf(a).x(3).x(0) -= direction.x(3)
        End Sub

        Public Sub YawAndPitch3(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim y As Double = (d.X(0) / Width * Math.PI) * YawRate
            Dim p As Double = (d.X(1) / Height * Math.PI) * PitchRate
            If y > Math.PI Then
                y = Math.PI
            ElseIf y < -Math.PI Then
                y = -Math.PI
            End If
            If p > Math.PI Then
                p = Math.PI
            ElseIf p < -Math.PI Then
                p = -Math.PI
            End If

            Dim axis1, axis2 As New Vector(4, True)
            axis1 = axis1.UnitVec(1)
            axis2 = axis2.UnitVec(2)
            m *= m.RotAxisMat(axis2, y)
            m *= m.RotAxisMat(axis1, p)
        End Sub

        Public Sub RollAndZoom3(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim pt As New Point(e.Location.X - Width / 2.0, e.Location.Y - Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim r As Double = d.X(0) / Width * Math.PI * RollRate
            If r > Math.PI Then
                r = Math.PI
            ElseIf r < -Math.PI Then
                r = -Math.PI
            End If
            ' Applied as a step each frame while held, not stored as Accel.
            Dim f As Double = d.X(1) / Height * ZoomRate

            Dim direction As New Vector(4, True)
            direction = direction.ZeroVec
            direction.x(3) = f
            Dim tmp As Matrix
            tmp = m.Clone
            tmp.x(1).x(0) = 0
            tmp.x(2).x(0) = 0
            tmp.x(3).x(0) = 0

            ' The step is turned by m as it stood before this frame's roll, because the roll is
            ' multiplied on afterwards.
            direction = tmp * direction

            Dim axis As New Vector(4, True)
            axis = axis.UnitVec(3)
            m *= m.RotAxisMat(axis, r)
            m.x(1).x(0) += direction.x(1)
            m.x(2).x(0) += direction.x(2)
            m.x(3).x(0) += direction.x(3)
        End Sub

        Public Sub Translate3(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim pt As New Point(e.Location.X - Width / 2.0, 0 - e.Location.Y + Height / 2.0)
            Dim d As New Vector(2)
            d.X(0) = pt.X
            d.X(1) = pt.Y
            Dim px As Double = d.X(0) / Width * ZoomRate
            Dim py As Double = d.X(1) / Height * ZoomRate

            Dim direction As New Vector(4, True)
            direction = direction.ZeroVec
            direction.X(1) = px
            direction.X(2) = py
            Dim tmp As Matrix
            tmp = m.Clone
            tmp.x(1).x(0) = 0
            tmp.x(2).x(0) = 0
            tmp.x(3).x(0) = 0

            direction = tmp * direction
            m.x(1).x(0) += direction.x(1)
            m.x(2).x(0) += direction.x(2)
            m.x(3).x(0) += direction.x(3)
        End Sub
    End Class
End Namespace
