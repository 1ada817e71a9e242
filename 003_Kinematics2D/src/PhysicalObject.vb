Imports Microsoft.DirectX

Public Class PhysicalObject

    Public centerOfMass As Vector2 'Center of mass of sphere
    Public mass As Single 'Mass of the sphere

    'Coefficient of Restitution:
    Public Shared coeffcientOfRestitution As Single = 0.8
    '0.0 means a perfectly inelastic collision - i.e they stick together
    '1.0 means a perfectly Elastic collision.


    Public velocity As Vector2
    Public positionVector As Vector2
    Public acceleration As Vector2

    'An objectsRegister is used to keep track of all objects on the screen!
    Public Shared objectsRegistry As New List(Of PhysicalObject)
    ''' <summary>
    ''' The collision code writes position and velocity only while this is True.
    ''' </summary>
    Public modifiable As Boolean = True 'Should be False for a static object. Reason for this would be devlope an "Artificial Intellignce" - Primitive one at least.

    Public Shared graphics As GraphicsHandler

    'Temporary approach to visualizing objecs trjectory (h4ck)
    Public isPhantom As Boolean

    ''' <summary>
    ''' Force is added straight to acceleration without dividing by mass.
    ''' </summary>
    Public Sub applyForce(ByVal force As Vector2)
        acceleration.X += force.X
        acceleration.Y += force.Y
    End Sub

    ''' <summary>
    ''' Velocity is updated before position, so each step moves by the new velocity.
    ''' Acceleration is not cleared here, so applied forces keep acting until reset.
    ''' </summary>
    Public Sub calculatePosition(ByVal deltaTime As Single)
        velocity.X += acceleration.X * deltaTime
        velocity.Y += acceleration.Y * deltaTime
        positionVector.X += velocity.X * deltaTime
        positionVector.Y += velocity.Y * deltaTime
    End Sub

    Public Overridable Sub draw()

    End Sub

    Public Sub drawTrajectory(ByVal deltaTime As Single, ByVal time As Integer, ByVal timeGap As Integer)

        Dim itmediateTime As Integer
        Dim x, y, yComponent, xComponent As Single

        xComponent = positionVector.X
        yComponent = positionVector.Y
        ' These are per-step terms, so at step n the point is p + v(n dt) + 0.5 a (n dt)^2.
        ' For dt=0.1, a=10, n=5 the last term is 0.005*10*25 = 1.25, which equals
        ' 0.5*10*0.5^2.
        x = velocity.X * deltaTime
        y = velocity.Y * deltaTime

        Dim x0, y0 As Single
        x0 = 0.5 * deltaTime * deltaTime * acceleration.X
        y0 = 0.5 * deltaTime * deltaTime * acceleration.Y

        Dim xPoint, yPoint As Single

        For itmediateTime = 0 To time

            xPoint = xComponent + x * itmediateTime + x0 * itmediateTime * itmediateTime
            yPoint = yComponent + y * itmediateTime + y0 * itmediateTime * itmediateTime

            ' timeGap must be positive, because Integer Mod by zero throws.
            If itmediateTime Mod timeGap = 0 Then
                graphics.drawPoint(xPoint, yPoint, 8)
            End If

        Next
    End Sub

    'NOTE: Probably will get rid off or will have to refactor when we will have more "  comlicated" trajectory models.
    Public Sub drawTrajectory2(ByVal deltaTime As Single, ByVal time As Integer, ByVal timeGap As Integer)

        ' A Static local in an instance method is kept per owning object, so each object
        ' builds its phantom once and reuses it on every call.
        Static phantomObj As Sphere

        Dim itmediateTime As Integer
        Dim hasCollided As Boolean = False
        Dim wasModifiable As Boolean
        '------------------------------------------------------------------------------------------------------------------
        If phantomObj Is Nothing Then
            ' The base constructor puts the phantom into objectsRegistry, so isPhantom is what
            ' lets the loop below skip it and other phantoms.
            phantomObj = New Sphere(System.Drawing.Color.White)
            phantomObj.isPhantom = True
        End If

        With phantomObj
            .positionVector.X = Me.positionVector.X
            .positionVector.Y = Me.positionVector.Y
            .velocity.X = Me.velocity.X
            .velocity.Y = Me.velocity.Y
            .acceleration.X = Me.acceleration.X
            .acceleration.Y = Me.acceleration.Y
            .mass = Me.mass
            ' The phantom collides with the owner's radius.
            .radius = If(TypeOf Me Is Sphere, CType(Me, Sphere).radius, 500)
        End With
        '------------------------- Initial Settings ----------------------------------------------------------

        For itmediateTime = 0 To time

            With phantomObj
                .velocity.X += .acceleration.X * deltaTime
                .velocity.Y += .acceleration.Y * deltaTime
                .positionVector.X += .velocity.X * deltaTime
                .positionVector.Y += .velocity.Y * deltaTime
            End With
            '-------------------- Check for Collision and Apply BounceBack effect ------------------------------------------------------
            Dim localObj As PhysicalObject

            For Each localObj In PhysicalObject.objectsRegistry

                If phantomObj Is localObj Or localObj.isPhantom Or localObj Is Me Then

                    Continue For

                Else

                    ' Marking the registered object unmodifiable makes the impulse code move
                    ' and bounce only the phantom, so the prediction never disturbs the real
                    ' scene; it is set back to what it was after the check.
                    wasModifiable = localObj.modifiable
                    localObj.modifiable = False

                    If TypeOf localObj Is Beam Then
                        hasCollided = Beam.handleCollisionImpulse(phantomObj, CType(localObj, Beam))
                    End If

                    If TypeOf localObj Is Sphere Then
                        hasCollided = Sphere.handleCollisionImpulse(phantomObj, localObj)
                    End If

                    localObj.modifiable = wasModifiable

                End If

            Next
            '-------------------------- Draw Each point of trajectory at every Given Time Gap ----------------------------------------------------------
            If itmediateTime Mod timeGap = 0 Then

                ' The phantom is stepped before the first draw, so the first point shown is
                ' one step ahead.
                graphics.drawPoint(phantomObj.positionVector.X, phantomObj.positionVector.Y, 10)

            End If

        Next
    End Sub
#Region "Trace_Calculation"
    Public Shared Sub drawLinearCollisionPoint(ByVal object1 As PhysicalObject, ByVal object2 As PhysicalObject)

        'NOTE: Graph x = -sin(theta) 
        ' Hence does not work for vertical lines.. Special case.
        'x = -(m1-m2)/(m1.s1,c1-m2.s2.c2)
        'y = sqrt(d2+(m2/m1)*(d2-d1))
        'Reference period: 15:01 - 15:16

        Dim d1, d2 As Single
        Dim c1, c2 As Single

        Dim x1, y1, vx1, vy1 As Single
        x1 = object1.positionVector.X
        y1 = object1.positionVector.Y
        vx1 = object1.velocity.X
        vy1 = object1.velocity.Y

        If vx1 = 0 Then

            Exit Sub

        End If

        d1 = vy1 / vx1
        c1 = y1

        Dim x2, y2, vx2, vy2 As Single
        x2 = object2.positionVector.X
        y2 = object2.positionVector.Y
        vx2 = object2.velocity.X
        vy2 = object2.velocity.Y

        If vx2 = 0 Then

            Exit Sub

        End If

        d2 = vy2 / vx2
        c2 = y2

        If d2 - d1 = 0 Then

            Exit Sub

        End If

        Dim x, y As Single
        ' Each path is the line y = d(x - x0) + y0, and this is where the two lines cross. For
        ' (0,0) moving (1,1) and (10,0) moving (-1,1), x = -10/-2 = 5 and y = 5. Only the
        ' paths are compared, not whether both objects reach the point at the same time.
        x = (c1 - c2 + d2 * x2 - d1 * x1) / (d2 - d1)
        y = d1 * (x - x1) + c1

        ' The crossing must lie ahead of each object. When vy is zero, y equals y1, so 0/0
        ' gives NaN, and NaN never passes the < 0 test.
        If ((x - x1) / vx1) < 0 Or (((y - y1) / vy1) < 0) Then

            Exit Sub

        End If
        If (((x - x2) / vx2) < 0) Or ((y - y2) / vy2) < 0 Then

            Exit Sub

        End If
        ' Crossings beyond 10000 on either axis are not drawn.
        If x > 10000 Or x < -10000 Or y > 10000 Or y < -10000 Then

            Exit Sub

        End If

        graphics.drawPoint(x, y, 50)

    End Sub

    Public Shared Sub drawParabolicCollisionPoint(ByVal object1 As PhysicalObject, ByVal object2 As PhysicalObject)

        ' x(t) = 1/2(F1-F2)t^2+(Vx1-Vx2)t+(x1-x2) :eq1
        ' y(t) = 1/2(Fy1-Fy2)t^2+(Vy1-Vy2)t+(y1-y2) :eq2
        ' t1 = [-b+sqrt(b^2-4ac)]/2a
        ' t2 = [-b-sqrt(b^2-4ac)]/2a
        ' Reference Has to be made to following notes incase this algo doesn't work as expect.
        ' See period 15:01 - 15:16
        ' See period 18:26 - 18:40
        ' Hints for optimizing (2) for special cases
        ' Upon Testing the results were not precise and inconsistant hence scraping algo.


        '*******************************************************************************'
        'Uses the quadratric formulae to calculate the collision points for two objects*'
        '*******************************************************************************'

        'Braking down of equations
        '1.FirstOrderByDiscriminantSquareRoot in QuadraticFormulae
        'FirstOrderByDiscriminentSquareRoot = [-b+sqrt(b^2-4ac)]
        'FODDR.SquareRoot = b^2-4ac
        '----------------------------------------------------------------------------------------------------------------------------------------
        'When t < 0 its inerpreted that the objects have hit in the past 
        ' Another way of putting this would be when t > 0. The time required to reach that point is less than the time elapsed. Therefore it is a past collision..
        'When ever (b-a) <0 the objects are parllel:- 
        '       Worst Case would be objects are completely Parllel. 
        '                                       Therefore Collision is Indeterminat.. do sumtng about it later....
        'When (b-a) = 0 Collision further & the objects arr imp such that they are not onli parllel but in same vertical axis:-
        '                                               Collision is directly in front of you.


        Dim x1, y1, x2, y2, vx1, vy1, vx2, vy2 As Single
        Dim ay1, ax1, ay2, ax2, a, b, c, root As Single
        Dim t1 As Single
        Dim t2 As Single
        '**********************************************************************************************************************
        'Inatiating the Displacemet,Velocity & Accleration Components for the 2 objects
        x1 = object1.positionVector.X
        y1 = object1.positionVector.Y
        x2 = object2.positionVector.X
        y2 = object2.positionVector.Y

        vx1 = object1.velocity.X
        vy1 = object1.velocity.Y
        vx2 = object2.velocity.X
        vy2 = object2.velocity.Y

        ax1 = object1.acceleration.X
        ay1 = object1.acceleration.Y
        ax2 = object2.acceleration.X
        ay2 = object2.acceleration.Y

        Dim xCollisionPoint, yCollisionPoint As Single
        'Calculating the Collision points

        a = 0.5 * (ax1 - ax2)
        ' When relative acceleration is zero the relative displacement is linear in t. Equal x
        ' velocities then divide by zero, which gives infinity or NaN rather than an
        ' exception.
        If a = 0 Then
            'UnDoing the half.. coz instantaniously the displacement turnes out to be a linear function of vairable "t"
            ' Hence creads no half equation like the pating..
            t1 = (x2 - x1) / (vx1 - vx2)
        Else
            b = vx1 - vx2
            c = x1 - x2 ' Hence lessning Doing the inverse stuff...(neglecting displaement over second constant)
            root = Math.Sqrt(b * b - 4 * a * c)
            ' Only the + root of a t^2 + b t + c = 0 is taken. A negative discriminant makes
            ' Sqrt return NaN, which fails the t > 0 test.
            t1 = (-b + root) / (2 * a)
        End If
        '**********************************************************************************************************
        graphics.drawConsoleText(CStr(t1))
        a = 0.5 * (ay1 - ay2)

        b = vy1 - vy2
        If a = 0 Then
            t2 = (y2 - y1) / (b)
            ' With no relative y motion, y gives no time, so the x time decides when the y
            ' positions already match.
            If b = 0 And y2 = y1 Then t2 = t1
        Else
            c = y1 - y2
            If b = 0 Then
                ' With b zero the equation is a t^2 + c = 0.
                t2 = Math.Sqrt(-c / a)
            Else
                root = Math.Sqrt(b * b - 4 * a * c)
                t2 = (-b + root) / (2 * a)
            End If
        End If

        graphics.drawConsoleText(CStr(t2))

        ' A point is drawn only when both axes give the same positive time, compared exactly.
        If (t1 > 0) And (t2 > 0) And (t1 = t2) Then

            xCollisionPoint = (0.5 * ax1 * t1 * t1) + (vx1 * t1) + x1
            yCollisionPoint = (0.5 * ay1 * t2 * t2) + (vy1 * t2) + y1
        Else
            Exit Sub
        End If


        If xCollisionPoint > 10000 Or xCollisionPoint < -10000 Or yCollisionPoint > 10000 Or yCollisionPoint < -10000 Then
            Exit Sub
        End If
        graphics.drawPoint(xCollisionPoint, yCollisionPoint, 50)

    End Sub
#End Region

    Public Sub New()

        ' The object is registered before any subclass constructor body runs.
        objectsRegistry.Add(Me)
        Trace.TraceError("M1 " & CStr(DateTime.Now))
        Trace.TraceError("Continued")
        '**********************************************************************************************************

    End Sub
End Class

Public Class Sphere

    Inherits PhysicalObject

    Public radius As Single
    Public color As System.Drawing.Color = Drawing.Color.White

    Public Sub New(ByVal color As System.Drawing.Color)
        Me.color = color
    End Sub


    Public Overrides Sub draw()

        graphics.drawCircle(Me.positionVector.X, Me.positionVector.Y, radius, color)
        ' Velocity is drawn cyan and acceleration green from the centre.
        graphics.drawVector(Me.positionVector, Me.velocity, Drawing.Color.Cyan)
        graphics.drawVector(Me.positionVector, Me.acceleration, Drawing.Color.LimeGreen)

    End Sub

    Public Shared Function handleCollisionImpulse(ByRef object1 As Sphere, ByRef object2 As Sphere) As Boolean

        '************************** Impluise Algorithm With Phantom Support ****************************'
        '*** Phantom object Not Modifiable, which has only effect of varibles which are inified on the same type of the Physicalobject
        ' Suppose you pass a phantom of type beam with non-same property for variables pased on the by the lineat re-set algorithm it will cause unexptcted behaviour


        Dim s, invMass1, invMass2, denominatorPart2, impulse, speed As Single
        Dim surfNormal, relVel As Vector2

        'For Pruposes of Optimization we need to check the distance Small Square Method
        If Math.Abs(object1.positionVector.X - object2.positionVector.X) > object1.radius + object2.radius Then

            Return False

            'When we are inscribin a square inside the cricle, we must be particullary carful of the True(Complete) side of the square not the Diagonal One

        End If
        If Math.Abs(object1.positionVector.Y - object2.positionVector.Y) > (object1.radius + object2.radius) Then

            Return False

        End If

        Dim dd As Single

        dd = (object1.positionVector.X - object2.positionVector.X) * (object1.positionVector.X - object2.positionVector.X) + (object1.positionVector.Y - object2.positionVector.Y) * (object1.positionVector.Y - object2.positionVector.Y)

        ' Squared distances are compared so no square root is needed. Touching or overlapping
        ' spheres go on to the impulse and return True.
        If (dd > (object1.radius + object2.radius) * (object1.radius + object2.radius)) Then

            Return False

        End If
        Dim centerOfContact, tangentVector, object1toc, object2toc As Vector2

        ' Only strictly overlapping spheres are pushed apart. Each modifiable one is put a
        ' radius away from the midpoint of the centres. With radii 1 and 1 and centres at 0
        ' and 1.5, the midpoint is 0.75 and the new centres are -0.25 and 1.75, exactly 2
        ' apart. Against an unmodifiable sphere, its surface point takes the midpoint's place.
        If (dd < (object1.radius + object2.radius) * (object1.radius + object2.radius)) Then
            ' Surface normal is the vector connecing the centers of the the sphere
            surfNormal = object2.positionVector - object1.positionVector
            surfNormal.Normalize()

            centerOfContact = 0.5 * (object1.positionVector + object2.positionVector)
            If Not object2.modifiable Then centerOfContact = object2.positionVector - surfNormal * object2.radius
            If Not object1.modifiable Then centerOfContact = object1.positionVector + surfNormal * object1.radius
            s = (object1.radius + object2.radius) - Math.Sqrt(dd)

            object1toc = -surfNormal * object1.radius
            object2toc = surfNormal * object2.radius

            If object1.modifiable Then

                object1.positionVector = centerOfContact + object1toc

            End If

            If object2.modifiable Then

                object2.positionVector = centerOfContact + object2toc

            End If

        End If

        ' This vector runs from object1's centre to object2's along the line of centres, the
        ' same direction as surfNormal, and carries the impulse.
        tangentVector.X = (centerOfContact + object2toc).X - (centerOfContact + object1toc).X
        tangentVector.Y = (centerOfContact + object2toc).Y - (centerOfContact + object1toc).Y
        tangentVector.Normalize()
        relVel = Vector2.Subtract(object1.velocity, object2.velocity)

        'Dividing in Two Parts to Avoid Numeric Overflow in Debug Mode
        invMass1 = 1 / object1.mass
        invMass2 = 1 / object2.mass
        '*********************************************************************************************************************************
        impulse = Vector2.Dot(relVel * -1 * (1 + PhysicalObject.coeffcientOfRestitution), tangentVector)
        ' Calcultae the Denomnator Part 1
        ' '(c.n)(c(1M1'+1/M2))'

        'Working around when the object2 is a Phantom Object
        If object2.modifiable = False Then

            ' With zero inverse mass the other object acts as infinitely heavy, so the phantom
            ' gets the whole bounce.
            invMass2 = 0

        End If

        denominatorPart2 = Vector2.Dot(tangentVector, tangentVector * (invMass1 + invMass2))

        speed = impulse / denominatorPart2

        If object1.modifiable = True Then

            object1.velocity = object1.velocity + (tangentVector * (speed / object1.mass))

        End If

        If object2.modifiable = True Then

            object2.velocity = Vector2.Add(object2.velocity, Vector2.Multiply(tangentVector, ((-speed) / object2.mass)))

        End If

        Return True

    End Function

End Class
