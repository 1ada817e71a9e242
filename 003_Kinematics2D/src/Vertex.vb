' Models a circular body that integrates its own motion and resolves circle-against-circle
' collisions. advancePosition trial-moves a phantom copy, halving the step while
' handleCollisionGeneric reports a collision, then moves the real body by the chosen step, runs
' collision handling against every registered body and refreshes the bounding box. handleCollision
' rejects pairs whose boxes or radii do not overlap, pushes the incident vertex out of overlap,
' then either treats the pair as resting contact, cancelling relative normal velocity and
' recording Contact entries on both, or applies a restitution impulse and clears their contacts.
' Because the first check reads boundingRectangle, recalculateBoundingBox must run after moves.
Option Strict Off

Imports System
Imports Microsoft
Imports Microsoft.DirectX
Imports System.Diagnostics

Public Class Vertex
    Inherits PhysicalBody

#Region "Variables"
    Public radius As Single
    Public color As System.Drawing.Color = Drawing.Color.White
    ''' <summary>
    ''' Normal acceleration component last cancelled in resting contact, stored by handleCollision.
    ''' </summary>
    Public reactionValue As Single
    ''' <summary>
    ''' Set by advancePosition when the body moved less than 5 units in its last step.
    ''' </summary>
    Public isStationary As Boolean
#End Region

#Region "Constructors"
    Sub New(ByVal color As System.Drawing.Color)
        centerOfMass.X = 0
        centerOfMass.Y = 0
        Me.color = color
    End Sub

#End Region

    ''' <summary>
    ''' The violet arrow sums reactionaryForce over all current contacts; the Static vector is
    ''' reused and zeroed on each call.
    ''' </summary>
    Public Overrides Sub draw()
        graphics.drawCircle(Me.positionVector.X, Me.positionVector.Y, Me.radius, Me.color)
        graphics.drawVector(Me.positionVector, Me.velocity, Drawing.Color.Cyan)
        graphics.drawVector(Me.positionVector, Me.acceleration, Drawing.Color.LimeGreen)
        Static netForce As Vector2
        netForce.X = 0
        netForce.Y = 0
        For Each contact In contacts
            netForce += contact.reactionaryForce
        Next
        'force line
        graphics.drawVector(Me.positionVector, netForce, Drawing.Color.Violet)
    End Sub

#Region "Collosions"

    ''' <summary>
    ''' Accumulates the force into acceleration component by component; mass and contactPoint are
    ''' not used, and the sum persists until allForcesReset clears it.
    ''' </summary>
    Public Overrides Sub applyForce(ByVal force As Vector2, ByVal contactPoint As Vector2)
        Me.acceleration.X += force.X
        Me.acceleration.Y += force.Y
    End Sub

    ''' <summary>
    ''' Uses the solid-sphere formula 2/5·m·r²; mass 2 and radius 5 give 2·25·2/5 = 20.
    ''' </summary>
    Public Function getMomentOfInertiaAboutCenterOfMass() As Single
        'For a solid sphere
        Return mass * radius * radius * 2 / 5
    End Function

    Public Shared Function identifyCollision(ByVal sphere As Vertex, ByVal PhysicalBody As PhysicalBody) As CollisionDescriptor

    End Function

    ''' <summary>
    ''' Builds a square of side 2·radius centred on the position; CInt rounds half to even, so
    ''' position (10.6, 20) with radius 3 gives X 8, Y 17, width and height 6. A coordinate too
    ''' large for Integer throws OverflowException, which is logged and then ends the whole program
    ''' through End.
    ''' </summary>
    Public Overrides Sub recalculateBoundingBox()
        Try
            boundingRectangle.X = CInt(positionVector.X - radius)
            boundingRectangle.Y = CInt(positionVector.Y - radius)
            boundingRectangle.Width = CInt(radius * 2)
            boundingRectangle.Height = CInt(radius * 2)
        Catch ex As OverflowException
            Trace.TraceError("E4: " & DateTime.Now())
            Trace.TraceError("Terminated")
            End
        End Try
    End Sub

    ''' <summary>
    ''' The Static locals are shared by every call because the method is Shared, and each is
    ''' overwritten before use. Only the incident vertex is repositioned or given a reaction force;
    ''' the reflecting one changes only through the impulse. Returns True only for an impulse
    ''' bounce, so resting contact and separation both return False and do not make advancePosition
    ''' shrink its step.
    ''' </summary>
    Public Shared Function handleCollision(ByRef incidentVertex As Vertex, ByRef reflectingVertex As Vertex) As Boolean
        Static intersectionBox As System.Drawing.Rectangle
        Static actionForce As Vector2
        Static relativeVelocity As Vector2
        Static distanceMagnitude As Single
        intersectionBox = Drawing.Rectangle.Intersect(incidentVertex.boundingRectangle, reflectingVertex.boundingRectangle)
        ' Non-overlapping boxes mean the circles cannot touch, so any stale contact on either side
        ' is dropped.
        If intersectionBox.IsEmpty Then
            incidentVertex.removeContact(reflectingVertex)
            reflectingVertex.removeContact(incidentVertex)
            Return False '(not yet optimally checked)
        End If
        ' Squared distance is compared with the squared radius sum to avoid a square root.
        distanceMagnitude = (incidentVertex.positionVector.X - reflectingVertex.positionVector.X) * (incidentVertex.positionVector.X - reflectingVertex.positionVector.X) _
                           + (incidentVertex.positionVector.Y - reflectingVertex.positionVector.Y) * (incidentVertex.positionVector.Y - reflectingVertex.positionVector.Y)
        If distanceMagnitude > (incidentVertex.radius + reflectingVertex.radius) * (incidentVertex.radius + reflectingVertex.radius) Then '(this is not the best way, but it's here
            incidentVertex.removeContact(reflectingVertex)
            reflectingVertex.removeContact(incidentVertex)
            Return False   'for... speed
        End If
        Static normal As Vector2
        ' The unit normal points from the incident centre toward the reflecting centre.
        normal = reflectingVertex.positionVector - incidentVertex.positionVector
        normal.Normalize()
        relativeVelocity = incidentVertex.velocity - reflectingVertex.velocity
        Static point As Vector2
        Static dX As Single
        If (distanceMagnitude <= (incidentVertex.radius + reflectingVertex.radius) * (incidentVertex.radius + reflectingVertex.radius)) Then
            ' point is the incident surface point facing the other body; moving back from it by
            ' radius plus the overlap dX shifts the incident centre by −dX along the normal. E.g.
            ' radii 10 and 10 with centres 15 apart give dX = 5, so the incident vertex moves 5
            ' units away and just touches.
            point = (incidentVertex.radius) * normal + incidentVertex.positionVector
            dX = (incidentVertex.radius + reflectingVertex.radius) - (Math.Sqrt(distanceMagnitude))
            If incidentVertex.modifiable Then
                incidentVertex.positionVector = point + -normal * (incidentVertex.radius + dX)
            End If
        End If
        ' Slow approaches, or pairs already in contact, are handled as resting contact rather than
        ' a bounce.
        If (Math.Abs(relativeVelocity.Length) < velocityQualifier) Or (incidentVertex.contactsBody(reflectingVertex)) Then
            Static reactionValue As Single
            ' reactionValue is how much of the incident acceleration presses into the other body;
            ' a negative value means it pulls away, so the contact ends.
            reactionValue = Vector2.Dot(incidentVertex.acceleration, normal)
            If reactionValue < 0 Then
                incidentVertex.removeContact(reflectingVertex)
                reflectingVertex.removeContact(incidentVertex)
                Return False
            End If
            ' The opposing force cancels that pressing component through applyForce, and the
            ' velocity update removes the relative velocity along the normal so the incident stops
            ' closing in.
            actionForce = -normal * reactionValue
            incidentVertex.reactionValue = reactionValue
            incidentVertex.velocity += -normal * Vector2.Dot(relativeVelocity, normal)
            incidentVertex.applyForce(actionForce, incidentVertex.positionVector)
            If Not incidentVertex.contactsBody(reflectingVertex) Then
                Dim newContact As New Contact
                newContact.contactingBody = reflectingVertex
                newContact.reactionaryForce = actionForce
                newContact.contactPoint = incidentVertex.positionVector + normal * incidentVertex.radius
                incidentVertex.addContact(newContact)
            End If
            ' Both sides record the same force and the same contact point on the incident surface;
            ' existing entries are left alone, so a continuing contact keeps the force recorded
            ' when it began.
            If Not reflectingVertex.contactsBody(incidentVertex) Then
                Dim newContact As New Contact
                newContact.contactingBody = incidentVertex
                newContact.reactionaryForce = actionForce
                newContact.contactPoint = incidentVertex.positionVector + normal * incidentVertex.radius
                reflectingVertex.addContact(newContact)
            End If
            Return False
        End If
        Static projectionOfV As Single
        Static invMass1, invMass2 As Single
        invMass1 = 1 / (incidentVertex.mass)
        invMass2 = 1 / (reflectingVertex.mass)
        ' Impulse j = −(1 + e)(vrel·n) / (n·n·(1/m1 + 1/m2)), with n unit length so n·n = 1. With
        ' both masses 1, e = 0.8 and vrel·n = 200, j = −360/2 = −180: the incident normal speed
        ' drops from 200 to 20 and a resting partner gains 180, leaving relative speed −160, that
        ' is −0.8·200.
        projectionOfV = Vector2.Dot(relativeVelocity * -1 * (1 + coeffcientOfRestitution), normal)
        If Not reflectingVertex.modifiable Then
            'mimics the concept of relative... not sure if this is fully correct
            invMass2 = 0
        End If
        ' With invMass2 at 0 the partner acts as infinite mass: in the same example j becomes −360
        ' and the incident normal speed goes from 200 to −160.
        Static term As Single
        term = Vector2.Dot(normal, normal * (invMass1 + invMass2))
        Dim j As Single = projectionOfV / term
        If incidentVertex.modifiable Then
            incidentVertex.velocity += normal * (j * invMass1)
        End If
        If reflectingVertex.modifiable Then
            reflectingVertex.velocity += normal * (-j * invMass2)
        End If
        ' A bounce ends any resting contact recorded between the pair.
        If incidentVertex.contactsBody(reflectingVertex) Then
            incidentVertex.removeContact(reflectingVertex)
        End If
        If reflectingVertex.contactsBody(incidentVertex) Then
            reflectingVertex.removeContact(incidentVertex)
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Scratch state lives in Static locals, which VB keeps per instance here because the method is
    ''' not Shared; the phantom copy is created once, with this body's colour, on the first call.
    ''' </summary>
    Public Overrides Sub advancePosition(ByVal deltaTime As Single)
        Static intermitentVertex As New Vertex(color)
        Static intermitentCollisionFlag = True
        Static intermitentCollisionDeltatime As Single
        Static top_velocity As Vector2
        Static top_positionVector As Vector2
        Static top_acceleration As Vector2
        Static iterationCounter As Integer
        Dim actualDisplacementVector As Vector2
        intermitentCollisionDeltatime = deltaTime
        intermitentCollisionFlag = True
        With intermitentVertex
            .mass = Me.mass
            .centerOfMass = Me.centerOfMass
            .acceleration = Me.acceleration
            .velocity = Me.velocity
            .positionVector = Me.positionVector
            .radius = Me.radius
            .isPhantom = True
        End With
        top_velocity = Me.velocity
        top_positionVector = Me.positionVector
        top_acceleration = Me.acceleration
        ' Each call restarts from the full deltaTime and the snapshot taken above.
        iterationCounter = 0
        Do While intermitentCollisionFlag = True
            iterationCounter += 1
            ' At most five trial moves run, so the step can be halved up to five times, down to
            ' deltaTime/32; with deltaTime 0.1 that is 0.003125.
            If iterationCounter > 5 Then
                Exit Do
            End If
            With intermitentVertex
                ' Each trial restarts from the snapshot, updating velocity before position so the
                ' move uses the new velocity.
                .velocity = top_velocity + top_acceleration * intermitentCollisionDeltatime
                .positionVector = top_positionVector + .velocity * intermitentCollisionDeltatime
            End With
            Try
                For Each testSubjectBody In globalObjectsRegistry
                    If testSubjectBody.isPhantom Then
                        Continue For
                    End If
                    ' Any True restarts the trial with half the step; the loop ends once a full
                    ' scan gets False from every body scanned.
                    intermitentCollisionFlag = handleCollisionGeneric(intermitentVertex, testSubjectBody)
                    If intermitentCollisionFlag Then
                        intermitentCollisionDeltatime = intermitentCollisionDeltatime / 2
                        Continue Do
                    End If
                Next
            Catch ex As InvalidOperationException

            End Try
        Loop
        ' The real body takes the accepted step; time cut off by halving is not made up later, so
        ' the body travels less this frame. E.g. velocity 0, acceleration 10 and step 0.1 give
        ' velocity 1 and a 0.1 move.
        Me.velocity += Me.acceleration * intermitentCollisionDeltatime
        Me.positionVector += Me.velocity * intermitentCollisionDeltatime
        actualDisplacementVector = Me.positionVector - top_positionVector
        ' Less than 5 units of actual displacement counts as stationary.
        If actualDisplacementVector.Length < 5 Then
            Me.isStationary = True
        Else
            Me.isStationary = False
        End If
        For Each body In globalObjectsRegistry
            If body.isPhantom Then
                Continue For
            End If
            ' The body meets itself in this scan, which handleCollisionGeneric returns False for.
            handleCollisionGeneric(Me, body)
        Next
        ' Runs last so the box matches the new position for later collision checks.
        Me.recalculateBoundingBox()
    End Sub
End Class
