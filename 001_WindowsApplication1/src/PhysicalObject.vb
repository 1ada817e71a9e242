' Holds the motion state shared by simulated bodies and predicts where bodies will go. applyForce
' adds the force straight into acceleration, without dividing by mass. calculatePosition then
' advances velocity and position, and the prediction routines extrapolate the current state
' without changing it. All drawing goes through the shared graphics field, which must be set
' before drawTrajectory or either collision-point routine runs.
Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing

Public Class PhysicalObject
    Public centerOfMass As Vector2
    Public mass As Single
    Public velocity As Vector2
    Public positionVector As Vector2
    Public acceleration As Vector2

    Public Shared graphics As GraphicsHandler
    Dim previousAcceleration As Vector2

    Public Sub applyForce(ByVal force As Vector2)
        acceleration.X = acceleration.X + force.X
        acceleration.Y = acceleration.Y + force.Y
    End Sub

    ''' <summary>
    ''' Velocity is updated first and position uses the new velocity, e.g. v = 0, a = 10, dt = 0.1
    ''' gives v = 1 and a position step of 0.1.
    ''' </summary>
    Public Sub calculatePosition(ByVal deltaTime As Single)
        velocity.X = velocity.X + acceleration.X * deltaTime
        velocity.Y = velocity.Y + acceleration.Y * deltaTime
        positionVector.X = positionVector.X + velocity.X * deltaTime
        positionVector.Y = positionVector.Y + velocity.Y * deltaTime
    End Sub

    Public Overridable Sub draw()
    End Sub


    ''' <summary>
    ''' Steps i from 0 to time in increments of deltaTime. vx0 and ax are prescaled, so x = x0 +
    ''' v*(i*dt) + a*(i*dt)^2/2. A point is marked every timeGap steps, so timeGap must not be zero
    ''' or Mod throws.
    ''' </summary>
    Public Sub drawTrajectory(ByVal deltaTime As Single, ByVal time As Integer, ByVal timeGap As Integer)
        Dim x0 As Single = positionVector.X
        Dim x As Single
        Dim y0 As Single = positionVector.Y
        Dim y As Single
        Dim vx0 As Single = velocity.X * deltaTime
        Dim vy0 As Single = velocity.Y * deltaTime
        Dim ax As Single
        Dim ay As Single

        ax = CSng(0.5 * deltaTime * deltaTime * acceleration.X)
        ay = CSng(0.5 * deltaTime * deltaTime * acceleration.Y)

        For i As Integer = 0 To time
            x = x0 + vx0 * i + ax * i * i
            y = y0 + vy0 * i + ay * i * i


            If i Mod timeGap = 0 Then
                graphics.drawPoint(x, y, 8)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Treats each body as moving along a straight line of slope vy/vx through its position and
    ''' marks where the two paths cross. The bodies need not reach that point at the same time.
    ''' Example: (0,0) moving (1,1) and (10,0) moving (-1,1) give slopes 1 and -1, so x = (-10)/(-2)
    ''' = 5 and y = 5.
    ''' </summary>
    Shared Sub drawLinearCollisionPoint(ByVal object1 As PhysicalObject, ByVal object2 As PhysicalObject)

        Dim bInitial1 As Single
        Dim x1 As Single = object1.positionVector.X
        Dim y1 As Single = object1.positionVector.Y
        Dim m1 As Single
        Dim vx1 As Single = object1.velocity.X
        Dim vy1 As Single = object1.velocity.Y


        Dim bInitial2 As Single
        Dim x2 As Single
        Dim y2 As Single
        Dim m2 As Single
        Dim vx2 As Single
        Dim vy2 As Single

        Dim xCollisionPoint As Single
        Dim yCollisionPoint As Single

        ' A vertical path has no finite slope, so no point is drawn.
        If vx1 = 0 Then
            Exit Sub
        Else
            m1 = vy1 / vx1
            bInitial1 = y1
        End If

        x2 = object2.positionVector.X
        y2 = object2.positionVector.Y
        vx2 = object2.velocity.X
        vy2 = object2.velocity.Y

        'Avoid division by 0 later
        If vx2 = 0 Then
            Exit Sub
        Else
            m2 = vy2 / vx2
            bInitial2 = y2
        End If

        ' Parallel paths never cross.
        If m2 - m1 = 0 Then
            Exit Sub
        End If

        xCollisionPoint = (bInitial1 - bInitial2 + m2 * x2 - m1 * x1) / (m2 - m1)


        yCollisionPoint = m1 * (xCollisionPoint - x1) + bInitial1

        ' Keeps the point only if it lies ahead of both bodies on each axis and inside the
        ' -10000..10000 world range.
        If (xCollisionPoint - x1) / vx1 < 0 Or (yCollisionPoint - y1) / vy1 < 0 Then
            Exit Sub
        ElseIf (xCollisionPoint - x2) / vx2 < 0 Or (yCollisionPoint - y2) / vy2 < 0 Then
            Exit Sub
        ElseIf xCollisionPoint > 10000 Or xCollisionPoint < -10000 Or yCollisionPoint > 10000 Or yCollisionPoint < -10000 Then
            Exit Sub
        End If
        graphics.drawPoint(xCollisionPoint, yCollisionPoint, 50)

    End Sub

    ''' <summary>
    ''' Solves for the time each coordinate gap closes under constant acceleration, (x1 - x2) + (vx1
    ''' - vx2)t + (ax1 - ax2)t^2/2 = 0, taking only the root with +sqrt. It prints both times and
    ''' marks the meeting point only when both are positive and exactly equal.
    ''' </summary>
    Shared Sub drawParabolicCollisionPoint(ByVal object1 As PhysicalObject, ByVal object2 As PhysicalObject)
        Dim a As Single
        Dim ax1 As Single
        Dim ay1 As Single
        Dim ax2 As Single
        Dim ay2 As Single
        Dim b As Single
        Dim c As Single
        Dim x1 As Single = object1.positionVector.X
        Dim y1 As Single = object1.positionVector.Y
        Dim x2 As Single = object2.positionVector.X
        Dim y2 As Single = object2.positionVector.Y
        Dim t1 As Single
        Dim t2 As Single
        Dim vx1 As Single = object1.velocity.X
        Dim vy1 As Single = object1.velocity.Y
        Dim vx2 As Single = object2.velocity.X
        Dim vy2 As Single = object2.velocity.Y

        ax1 = object1.acceleration.X
        ay1 = object1.acceleration.Y
        ax2 = object2.acceleration.X
        ay2 = object2.acceleration.Y

        'Calculate time over which x coordinate lines up
        a = CSng(0.5 * (ax1 - ax2))

        ' With equal accelerations the equation is linear, e.g. x1 = 0, x2 = 10, vx1 = 1, vx2 = -1
        ' gives t1 = 10 / 2 = 5.
        If a = 0 Then
            t1 = (x2 - x1) / (vx1 - vx2)
        Else
            b = vx1 - vx2
            c = x1 - x2
            ' A negative discriminant makes Math.Sqrt return NaN. NaN fails every later
            ' comparison, so nothing is drawn.
            t1 = (-b + CSng(Math.Sqrt(b * b - 4 * a * c))) / (2 * a)
        End If
        graphics.drawConsoleText(CType(t1, String))

        'Calculate time over which y coordinate lines up
        a = CSng(0.5 * (ay1 - ay2))

        b = vy1 - vy2

        If a = 0 Then
            t2 = (y2 - y1) / b
            ' With matching y velocity and acceleration the y gap never changes; when it is
            ' already closed, t1 alone decides.
            If b = 0 And y2 = y1 Then
                t2 = t1
            End If
        Else
            c = y1 - y2

            If b = 0 Then
                ' With no linear term, t = sqrt(-c / a).
                t2 = CSng(Math.Sqrt(-c / a))
            Else
                'Use quadratic formula to solve for t2
                t2 = (-b + CSng(Math.Sqrt(b * b - 4 * a * c))) / (2 * a)
            End If
        End If
        graphics.drawConsoleText(CType(t2, String))

        Dim xCollision As Single
        Dim yCollision As Single
        ' The position is taken from object1's own motion at the shared time.
        If t1 > 0 And t2 > 0 And t1 = t2 Then
            xCollision = CSng(0.5 * ax1 * t1 * t1 + vx1 * t1 + x1)
            yCollision = CSng(0.5 * ay1 * t2 * t2 + vy1 * t2 + y1)
        Else
            Exit Sub
        End If
        If xCollision > 10000 Or xCollision < -10000 Or yCollision > 10000 Or yCollision < -10000 Then
        Else
            graphics.drawPoint(xCollision, yCollision, 50)
        End If

    End Sub
End Class
