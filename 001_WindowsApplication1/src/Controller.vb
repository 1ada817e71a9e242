Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput

Partial Public Class Controller

    ''' <summary>
    ''' The frame loop, run until the window closes. Gravity is applied once, since applyForce
    ''' accumulates. The keyboard is held exclusively, so Escape closes the window.
    ''' </summary>
    Private Sub collisionLoop()
        ' Every pass advances the simulation by this fixed 0.016 s, however long the frame really
        ' took.
        Const deltaTime As Single = 0.016
        ' The order matters further down: spheres(0), the red one, and spheres(1), the yellow one,
        ' are the pair whose trajectory and collision points are drawn after each frame.
        Dim spheres() As Sphere = { _
            New Sphere(Color.Red) With {.mass = 1, .radius = 600, .positionVector = New Vector2(-6000, 6000), .velocity = New Vector2(3000, 0)}, _
            New Sphere(Color.Yellow) With {.mass = 2, .radius = 800, .positionVector = New Vector2(4000, 7000), .velocity = New Vector2(-2500, 1000)}, _
            New Sphere(Color.DeepSkyBlue) With {.mass = 1, .radius = 500, .positionVector = New Vector2(0, 2000), .velocity = New Vector2(1500, 3000)}}
        ' A floor at y = -8000, a ramp from (-10000, -2000) down to (-3000, -8000), and two walls
        ' at x = -9500 and x = 9500.
        Dim beams() As Beam = { _
            New Beam(New Vector2(-10000, -8000), New Vector2(10000, -8000)), _
            New Beam(New Vector2(-10000, -2000), New Vector2(-3000, -8000)), _
            New Beam(New Vector2(-9500, -10000), New Vector2(-9500, 10000)), _
            New Beam(New Vector2(9500, -10000), New Vector2(9500, 10000))}

        For Each body As Sphere In spheres
            body.applyForce(New Vector2(0, -2000))
        Next

        Do While target.Created
            ' Without focus the pass waits a second and then goes on with the frame anyway, so the
            ' scene keeps stepping at about one frame per second.
            If Not target.Focused Then
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
            End If

            keyboardHandler.Poll()
            If keyboardHandler.KeyPress(Key.Escape) Then
                ' Exit Do leaves at once, so nothing is drawn for a form that is already closing.
                target.FindForm().Close()
                Exit Do
            End If

            graphics.blankSecondarySurface()
            graphics.drawCoordinateAxes()
            ' All spheres move first, and only then are collisions resolved on the new positions.
            For i As Integer = 0 To spheres.Length - 1
                spheres(i).calculatePosition(deltaTime)
            Next
            For i As Integer = 0 To spheres.Length - 1
                ' Starting j at i + 1 tests each pair of spheres once; for the last sphere this
                ' loop runs zero times.
                For j As Integer = i + 1 To spheres.Length - 1
                    Sphere.handleCollisionImpulse(spheres(i), spheres(j))
                Next
                For Each floor As Beam In beams
                    Beam.handleCollisionImpulse(spheres(i), floor)
                Next
            Next

            For Each body As Sphere In spheres
                body.draw()
            Next
            For Each floor As Beam In beams
                graphics.drawLine(floor.leftPoint, floor.rightPoint, Color.White)
            Next
            ' The trajectory and collision points are drawn after the spheres, so they lie on top
            ' of them.
            spheres(0).drawTrajectory(deltaTime, 120, 10)
            PhysicalObject.drawLinearCollisionPoint(spheres(0), spheres(1))
            PhysicalObject.drawParabolicCollisionPoint(spheres(0), spheres(1))

            ' Flip shows the finished frame; DoEvents then lets key and close messages reach the
            ' window, and target.Created turns false once the window is gone.
            graphics.Flip()
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop
    End Sub

End Class
