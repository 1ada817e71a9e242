' Defines the abstract base for simulated 2D bodies: shared kinematic state, a registry that every
' constructed body joins, and helpers that draw predicted paths and crossing points.
' Vertex.applyForce only adds to acceleration, so forces are cleared with allForcesReset before
' they are applied again and before advancePosition moves bodies. advancePosition relies on
' handleCollisionGeneric to route each pair of bodies to the handler for their types. Collision
' handlers share state through each body's contacts list, which holds at most one Contact per
' touching body, and through the shared restitution coefficient and velocityQualifier. Bodies
' flagged isPhantom stay in the registry but are skipped by registry scans, so scratch copies can
' run collision code without being collided against.
Imports Microsoft
Imports Microsoft.DirectX
Imports System
Imports System.Diagnostics

Public MustInherit Class PhysicalBody

#Region "Public Variables"

    Public centerOfMass As Vector2 'not always needed
    Public mass As Single
    Public velocity As Vector2
    Public positionVector As Vector2
    Public acceleration As Vector2
    Public orientation As Vector2
    Public angularVelocity As Single = 0
    Public angularMomentum As Single = 0
    Public torque As Single
    '''<summary>If unmodifiable, it will not change its velocity under external forces</summary>
    Public modifiable As Boolean = True
    ''' <summary>
    ''' One drawing handler shared by every body; it must be assigned before any draw or trajectory
    ''' method runs.
    ''' </summary>
    Public Shared graphics As GraphicsHandler
    ''' <summary>
    ''' Registry scans in this class and in Vertex skip phantom bodies, so scratch copies used for
    ''' prediction are never collided against there.
    ''' </summary>
    Public isPhantom As Boolean
    ''' <summary>
    ''' Integer axis-aligned box that Vertex.handleCollision intersects as a quick rejection before
    ''' the exact distance test; it is only current after recalculateBoundingBox.
    ''' </summary>
    Public boundingRectangle As Drawing.Rectangle
    ''' <summary>
    ''' Touching bodies, kept to at most one entry per contactingBody by addContact; removeContact
    ''' and contactsBody rely on that.
    ''' </summary>
    Public contacts As New List(Of Contact)
    Public restCounter As Integer
    Public restTolerance As Integer = 5

#End Region

#Region "Public Shared Variables"
    '0: completely inelastic collision
    '1: perfectly elastic collision
    Public Shared coeffcientOfRestitution As Single = 0.8
    ''' <summary>
    ''' Filled by the constructor, so it holds every body created, phantoms included; nothing here
    ''' removes entries.
    ''' </summary>
    Public Shared globalObjectsRegistry As New List(Of PhysicalBody)
    ''' <summary>
    ''' Relative speed below which Vertex.handleCollision treats two touching vertices as resting
    ''' contact instead of bouncing them apart.
    ''' </summary>
    Public Shared velocityQualifier As Single = 100

#End Region

    ''' <summary>
    ''' Does nothing by default; Vertex overrides it to draw itself.
    ''' </summary>
    Public Overridable Sub draw()
    End Sub

    ''' <summary>
    ''' Plots the closed-form path p + v·t + ½·a·t² with t = i·deltaTime, holding velocity and
    ''' acceleration fixed and ignoring collisions. For example deltaTime 0.1, velocity.X 20 and
    ''' acceleration.X 10 give at i = 5 an x offset of 2·5 + 0.05·25 = 11.25. Only every timeGap-th
    ''' step is drawn, so timeGap must be nonzero because integer Mod by zero throws.
    ''' </summary>
    Public Sub drawTrajectory(ByVal deltaTime As Single, ByVal time As Integer, ByVal timeGap As Integer)
        Dim thisX, thisY As Single
        Dim startX As Single = Me.positionVector.X
        Dim startY As Single = Me.positionVector.Y
        Dim deltaVx As Single = Me.velocity.X * deltaTime
        Dim deltaVy As Single = Me.velocity.Y * deltaTime
        Dim aFactorX As Single = 0.5 * deltaTime * deltaTime * Me.acceleration.X
        Dim aFactorY As Single = 0.5 * deltaTime * deltaTime * Me.acceleration.Y
        For i As Integer = 0 To time  'step in time 
            thisX = startX + deltaVx * i + aFactorX * i * i
            thisY = startY + deltaVy * i + aFactorY * i * i
            If i Mod timeGap = 0 Then
                graphics.drawPoint(thisX, thisY, 8)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Predicts the path by stepping a phantom Vertex copy through advancePosition and the
    ''' collision handlers, so bounces off other bodies show in the dotted path. The Static phantom
    ''' is created once per body and refreshed from this body's state on each call.
    ''' </summary>
    Public Sub drawTrajectory2(ByVal deltaTime As Single, ByVal time As Integer, ByVal timeGap As Integer)
        Static phantomVertex As Vertex
        Dim flag As Boolean
        Dim wasModifiable As Boolean
        If phantomVertex Is Nothing Then
            phantomVertex = New Vertex(Drawing.Color.White)
            phantomVertex.isPhantom = True
        End If
        With phantomVertex
            .positionVector.X = Me.positionVector.X
            .positionVector.Y = Me.positionVector.Y
            .velocity.X = Me.velocity.X
            .velocity.Y = Me.velocity.Y
            .acceleration.X = Me.acceleration.X
            .acceleration.Y = Me.acceleration.Y
            .mass = Me.mass
            ' Bodies that are not vertices get a fixed radius of 500 for the prediction.
            .radius = If(TypeOf Me Is Vertex, CType(Me, Vertex).radius, 500)
        End With
        For i As Integer = 0 To time  'step in time 
            phantomVertex.advancePosition(deltaTime)
            For Each body In PhysicalBody.globalObjectsRegistry
                If (phantomVertex Is body) Or body.isPhantom Or body Is Me Then
                    Continue For
                End If
                ' Other bodies are made unmodifiable for the test so collision responses change
                ' only the phantom; the flag is restored right after.
                wasModifiable = body.modifiable
                body.modifiable = False
                If TypeOf (body) Is Edge Then
                    flag = Edge.handleCollision(phantomVertex, CType(body, Edge))
                End If
                If TypeOf (body) Is Beam Then
                    flag = Beam.handleCollision(phantomVertex, CType(body, Beam))
                End If
                If TypeOf (body) Is Vertex Then
                    flag = Vertex.handleCollision(phantomVertex, body)
                End If
                body.modifiable = wasModifiable
            Next
            If i Mod timeGap = 0 Then
                graphics.drawPoint(phantomVertex.positionVector.X, phantomVertex.positionVector.Y, 10)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws where the straight-line paths of two bodies cross, modelling each as y = slope·(x −
    ''' x0) + y0 with slope vy/vx. It gives up on vertical motion (vx = 0) and on parallel paths
    ''' with equal slopes. E.g. body 1 at (0,0) moving (1,1) and body 2 at (10,0) moving (−1,1) give
    ''' x = (0 − 0 − 10 − 0)/(−1 − 1) = 5 and y = 5.
    ''' </summary>
    Public Shared Sub drawLinearCollisionPoint(ByVal object1 As PhysicalBody, ByVal object2 As PhysicalBody)
        Dim x1 As Single = object1.positionVector.X
        Dim y1 As Single = object1.positionVector.Y
        Dim Vx As Single = object1.velocity.X
        Dim y1velocity As Single = object1.velocity.Y
        If Vx = 0 Then
            Exit Sub
        End If
        Dim degree1 As Single = y1velocity / Vx 'the degree of the polynomial equation y = (slope) x + (constant)
        Dim degree0 As Single = y1
        Dim x2 As Single = object2.positionVector.X
        Dim y2 As Single = object2.positionVector.Y
        Dim Vx2 As Single = object2.velocity.X
        Dim y2velocity As Single = object2.velocity.Y
        If Vx2 = 0 Then
            Exit Sub
        End If
        Dim degree1b As Single = y2velocity / Vx2  'the degree of the polynomial equation y = (slope) x + (constant)
        Dim degree0b As Single = y2
        If degree1b - degree1 = 0 Then
            Exit Sub
        End If
        Dim collisionX As Single = (degree0 - degree0b + degree1b * x2 - degree1 * x1) / (degree1b - degree1)
        Dim collisionY As Single = degree1 * (collisionX - x1) + degree0
        If ((collisionX - x1) / Vx < 0) Or ((collisionY - y1) / y1velocity < 0) Then  '(collisionX - x1) / Vx is the time it takes object 1 to reach the point of collision from its current position
            Exit Sub
        End If
        ' Both bodies must head toward the crossing on each axis; arrival times are not compared,
        ' so they need not reach it together.
        If ((collisionX - x2) / Vx2 < 0) Or ((collisionY - y2) / y2velocity < 0) Then
            Exit Sub
        End If
        ' Crossings beyond ±10000 on either axis are not drawn.
        If collisionX > 10000 Or collisionX < -10000 Or collisionY > 10000 Or collisionY < -10000 Then
            Exit Sub
        End If
        graphics.drawPoint(collisionX, collisionY, 50)
    End Sub

    ''' <summary>
    ''' For each axis solves ½(a1 − a2)t² + (v1 − v2)t + (p1 − p2) = 0 for the time the bodies share
    ''' that coordinate, taking the (−b + √disc)/2a root, or the linear solution when accelerations
    ''' match. A point is drawn only when both times are positive and exactly equal. E.g. x1 = 0, x2
    ''' = 10, Vx1 = 2, Vx2 = 0 with equal x accelerations gives t1 = 10/2 = 5; if y positions and
    ''' motion match, t2 = 5 and the point is (10, y1).
    ''' </summary>
    Public Shared Sub drawParabolicCollisionPoint(ByVal object1 As PhysicalBody, ByVal object2 As PhysicalBody)
        Dim x1 As Single = object1.positionVector.X
        Dim y1 As Single = object1.positionVector.Y
        Dim x2 As Single = object2.positionVector.X
        Dim y2 As Single = object2.positionVector.Y
        Dim Vx1 As Single = object1.velocity.X
        Dim Vy1 As Single = object1.velocity.Y
        Dim Vx2 As Single = object2.velocity.X
        Dim Vy2 As Single = object2.velocity.Y
        Dim Ax1 As Single = object1.acceleration.X
        Dim Ay1 As Single = object1.acceleration.Y
        Dim Ax2 As Single = object2.acceleration.X
        Dim Ay2 As Single = object2.acceleration.Y
        Dim DA As Single
        Dim DB As Single
        Dim DC As Single
        DA = 0.5 * (Ax1 - Ax2)
        DB = (Vx1 - Vx2)
        DC = (x1 - x2)
        Dim t1 As Single
        If DA = 0 Then
            t1 = (x2 - x1) / (Vx1 - Vx2)
        Else
            Dim SquareRootTerm As Single
            ' A negative discriminant makes Math.Sqrt return NaN, which fails the t > 0 test
            ' below, so nothing is drawn.
            SquareRootTerm = Math.Sqrt(DB * DB - 4 * DA * DC)
            t1 = (-DB + SquareRootTerm) / (2 * DA)
        End If
        graphics.drawConsoleText(t1)
        DA = 0.5 * (Ay1 - Ay2)
        DB = Vy1 - Vy2
        Dim t2 As Single
        If DA = 0 Then
            t2 = (y2 - y1) / DB
            ' With no relative motion on y, that axis gives no time of its own, so the x time is
            ' used when the y positions already match.
            If DB = 0 And y2 = y1 Then
                t2 = t1
            End If
        Else
            DC = y1 - y2
            If DB = 0 Then
                ' With no relative y velocity the equation reduces to DA·t² + DC = 0.
                t2 = Math.Sqrt(-DC / DA)
            Else
                Dim SquareRootTerm As Single
                SquareRootTerm = Math.Sqrt(DB * DB - 4 * DA * DC)
                t2 = (-DB + SquareRootTerm) / (2 * DA)
            End If
        End If
        graphics.drawConsoleText(t2)
        Dim cx, cy As Single
        If t1 > 0 And t2 > 0 And t1 = t2 Then
            cx = 0.5 * Ax1 * t1 * t1 + Vx1 * t1 + x1
            cy = 0.5 * Ay1 * t2 * t2 + Vy1 * t2 + y1
        Else
            Exit Sub
        End If
        If cx > 10000 Or cx < -10000 Or cy > 10000 Or cy < -10000 Then
            Exit Sub
        End If
        graphics.drawPoint(cx, cy, 50)
    End Sub

    ''' <summary>
    ''' Every instance, phantoms included, registers itself here, so registry scans see it from
    ''' construction onward.
    ''' </summary>
    Sub New()
        PhysicalBody.globalObjectsRegistry.Add(Me)
        Trace.TraceError("M1 " & DateTime.Now())
        Trace.TraceError("Continued")
    End Sub

    ''' <summary>
    ''' Vertex.applyForce only adds to acceleration, so this must run before forces are reapplied
    ''' each step or they pile up across steps; phantoms are left alone.
    ''' </summary>
    Public Shared Sub allForcesReset()
        For Each body In globalObjectsRegistry
            If body.isPhantom Then
                Continue For
            End If
            body.acceleration.X = 0
            body.acceleration.Y = 0
            body.torque = 0
        Next
    End Sub

    ''' <summary>
    ''' Routes a pair to the handler for their types, swapping arguments where needed so the Vertex
    ''' or Ellipse comes first. A body paired with itself returns False, and any pairing not listed
    ''' reaches the end of the function and returns Boolean's default, False. Vertex.advancePosition
    ''' halves its step whenever this returns True.
    ''' </summary>
    Public Shared Function handleCollisionGeneric(ByVal body1 As PhysicalBody, ByVal body2 As PhysicalBody) As Boolean
        If body1 Is body2 Then
            Return False
        End If
        If (TypeOf (body1) Is Ellipse) And (TypeOf (body2) Is Beam) Then
            Return Beam.handleCollision(body1, body2)
        End If
        If (TypeOf (body1) Is Ellipse) And (TypeOf (body2) Is Edge) Then
            Return Edge.handleCollision(body1, body2)
        End If
        If (TypeOf (body1) Is Vertex) And (TypeOf (body2) Is Beam) Then
            Return Beam.handleCollision(body1, body2)
        End If
        If (TypeOf (body2) Is Vertex) And (TypeOf (body1) Is Beam) Then
            Return Beam.handleCollision(body2, body1)
        End If
        If (TypeOf (body1) Is Vertex) And (TypeOf (body2) Is Edge) Then
            Return Edge.handleCollision(body1, body2)
        End If
        If (TypeOf (body1) Is Edge) And (TypeOf (body2) Is Vertex) Then
            Return Edge.handleCollision(body2, body1)
        End If
        If (TypeOf (body1) Is Vertex) And (TypeOf (body2) Is Vertex) Then
            Return Vertex.handleCollision(body1, body2)
        End If
    End Function

    ''' <summary>
    ''' Vertex.handleCollision's first check reads boundingRectangle, so overrides must keep it
    ''' matching the current position.
    ''' </summary>
    Public MustOverride Sub recalculateBoundingBox()

    Public MustOverride Sub applyForce(ByVal force As Vector2, ByVal contactPoint As Vector2)

    Public MustOverride Sub advancePosition(ByVal deltaTime As Single)

    ''' <summary>
    ''' Removing an entry invalidates the enumerator, so the next step throws
    ''' InvalidOperationException; catching it ends the scan after the first match, which suffices
    ''' because addContact keeps one entry per body. With no match nothing changes.
    ''' </summary>
    Public Sub removeContact(ByVal body As PhysicalBody)
        Try
            For Each contact In contacts
                If contact.contactingBody Is body Then
                    contacts.Remove(contact)
                End If
            Next
        Catch ex As InvalidOperationException
        End Try
    End Sub

#Region "New Contacts"

    ''' <summary>
    ''' Returns False when the scan is cut short by InvalidOperationException as well as when no
    ''' contact names the body.
    ''' </summary>
    Public Function contactsBody(ByVal body As PhysicalBody) As Boolean
        Try
            For Each contact In contacts
                If contact.contactingBody Is body Then
                    Return True
                End If
            Next
        Catch ex As InvalidOperationException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rejects a second contact for a body already listed and leaves the existing entry, including
    ''' its reactionaryForce, untouched.
    ''' </summary>
    Public Function addContact(ByVal newContact As Contact) As Boolean
        For Each contact In contacts
            If contact.contactingBody Is newContact.contactingBody Then
                Return False
            End If
        Next
        contacts.Add(newContact)
        Return True
    End Function
#End Region

#Region "Static Methods"
    ''' <summary>
    ''' Rotates the caller's vector in place by angle radians, counter-clockwise in a y-up frame;
    ''' e.g. (1, 0) rotated by π/2 becomes about (0, 1). The old components are copied first because
    ''' each new one needs both.
    ''' </summary>
    Public Shared Sub rotateVector(ByRef targetVector As Vector2, ByVal angle As Single)
        Dim ox As Single = targetVector.X
        Dim oy As Single = targetVector.Y
        Dim cosine As Single = Math.Cos(angle)
        Dim sine As Single = Math.Sin(angle)
        targetVector.X = cosine * ox - sine * oy
        targetVector.Y = sine * ox + cosine * oy
    End Sub
#End Region

End Class ''End of PhysicalBody
