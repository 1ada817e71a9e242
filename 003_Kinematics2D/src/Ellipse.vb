' Moves a spinning ellipse-shaped body. Each step integrates torque into angular momentum and
' swings the body about its world center of mass. Forces applied between steps add to acceleration
' and torque, and advancePosition then uses them. draw shows the body, its motion vectors and its
' summed contact reactions.
Imports Microsoft.DirectX

Public Class Ellipse
    Inherits Vertex

    Sub New(ByVal color As System.Drawing.Color)
        MyBase.New(color)
    End Sub

    ''' <summary>
    ''' The base linear step runs first. The spin then turns the offsets of the position and the
    ''' orientation tip about ecp, which stays fixed. With position (0,0), centerOfMass (100,0) and
    ''' a half turn, relativeVec2 goes from (-100,0) to (100,0). Position becomes (200,0),
    ''' centerOfMass becomes (-100,0), and ecp stays at (100,0).
    ''' </summary>
    Public Overrides Sub advancePosition(ByVal deltaTime As Single)
        MyBase.advancePosition(deltaTime)
        'apply angular momentum
        angularMomentum += torque * deltaTime
        'apply angular velocity
        angularVelocity = (angularMomentum / getMomentOfInertiaAboutCenterOfMass())
        'calculate change in angular displacement
        Static angularDisplacement As Single
        angularDisplacement = angularVelocity * deltaTime

        Static ecp As Vector2
        ecp = positionVector + centerOfMass
        Static d As Vector2
        d = positionVector + orientation - ecp
        Static relativeVec2 As Vector2
        relativeVec2 = positionVector - ecp

        rotateVector(d, angularDisplacement)
        rotateVector(relativeVec2, angularDisplacement)

        positionVector = ecp + relativeVec2
        orientation = ecp + d - positionVector
        centerOfMass = ecp - positionVector

        recalculateBoundingBox()

    End Sub
    Public sideRatio As Single

    Overrides Sub draw()
        graphics.drawEllipse(radius, sideRatio, orientation, positionVector, color)
        graphics.drawVector(positionVector + centerOfMass, velocity, Color.Cyan)
        graphics.drawVector(positionVector + centerOfMass, acceleration, Color.LimeGreen)

        ' This is Static, so it must be zeroed here, or each draw would add to the last frame's
        ' sum.
        Static netForce As Vector2
        netForce.X = 0.0F
        netForce.Y = 0.0F

        Dim c As Contact
        For Each c In contacts
            netForce += c.reactionaryForce
        Next
        graphics.drawVector(positionVector, netForce, Color.Violet)
        graphics.drawCircle((positionVector + centerOfMass).X, (positionVector + centerOfMass).Y, 100, Color.Green)
        graphics.drawBox(boundingRectangle.X, boundingRectangle.Y, boundingRectangle.X + boundingRectangle.Width, boundingRectangle.Y + boundingRectangle.Height, Color.White)

    End Sub

    ''' <summary>
    ''' Builds a square of side twice the radius around positionVector. A coordinate too large for
    ''' Integer ends the program.
    ''' </summary>
    Overrides Sub recalculateBoundingBox()
        Try
            boundingRectangle.X = CInt(positionVector.X - radius)
            boundingRectangle.Y = CInt(positionVector.Y - radius)
            boundingRectangle.Width = CInt(radius * 2)
            boundingRectangle.Height = CInt(radius * 2)
        Catch OFE As OverflowException
            Trace.TraceError("E5: " & Date.Now)
            Trace.TraceError("Terminated")
            End
        End Try
    End Sub

    ''' <summary>
    ''' The force goes into acceleration as given. Torque is the cross product of the lever from the
    ''' world center of mass with the force: lever (0,100) and force (10,0) give -1000.
    ''' </summary>
    Overrides Sub applyForce(ByVal force As Vector2, ByVal impactPoint As Vector2)

        acceleration.X += force.X
        acceleration.Y += force.Y

        Dim additionalTorque As Single
        Static relativeVec As Vector2
        relativeVec = impactPoint - (positionVector + centerOfMass)
        additionalTorque = Vector2.Ccw(relativeVec, force)
        torque += additionalTorque

    End Sub

End Class
