Imports Microsoft.DirectX

Public Class Edge
    Inherits PhysicalBody

    Public leftPoint As Vector2
    Public rightPoint As Vector2
    Public length As Single
    Public leftToRightVec As Vector2
    Public leftHandedNormal As Boolean

    Public distanceThreshold As Single = 5.0

    Sub New(ByVal left As Vector2, ByVal right As Vector2)
        leftPoint = left
        rightPoint = right
        ' These are computed only here, so changing the end points later leaves length and
        ' leftToRightVec stale.
        leftToRightVec = right - left
        length = Vector2.Length(leftToRightVec)

    End Sub

    Overrides Sub recalculateBoundingBox()

    End Sub

    Overrides Sub applyForce(ByVal force As Vector2, ByVal contactPoint As Vector2)

    End Sub

    Overrides Sub draw()
        graphics.drawLine(leftPoint, rightPoint, Color.White)
    End Sub

    ''' <summary>
    ''' Velocity is updated first and position then uses the new velocity. With v=0, a=2 and dt=0.5,
    ''' v becomes 1 and position moves by 0.5.
    ''' </summary>
    Overrides Sub advancePosition(ByVal deltaTime As Single)
        velocity.X += acceleration.X * deltaTime
        velocity.Y += acceleration.Y * deltaTime

        'Adjust position
        positionVector.X += velocity.X * deltaTime
        positionVector.Y += velocity.Y * deltaTime
        recalculateBoundingBox()
    End Sub

    ''' <summary>
    ''' Bounces a vertex off the edge's line; the edge stands still, as if infinitely heavy. The
    ''' normal is the edge's direction turned a quarter turn clockwise, or anticlockwise when
    ''' leftHandedNormal is set, and points to the side where the vertex belongs. Within its radius
    ''' plus distanceThreshold of the line, the vertex is put back at its radius; if it moves toward
    ''' the edge, its velocity along the normal is reversed and scaled by the restitution, and the
    ''' result is True. Only a modifiable vertex is changed.
    ''' </summary>
    Public Shared Function handleCollision(ByVal vertex As Vertex, ByVal edge As Edge) As Boolean
        Dim normal As New Vector2(edge.leftToRightVec.Y / edge.length, -edge.leftToRightVec.X / edge.length)
        If edge.leftHandedNormal Then
            normal = -normal
        End If
        Dim distance As Single = Vector2.Dot(vertex.positionVector - edge.leftPoint, normal)
        If distance > vertex.radius + edge.distanceThreshold Then
            Return False
        End If
        If vertex.modifiable And distance < vertex.radius Then
            vertex.positionVector += normal * (vertex.radius - distance)
        End If
        Dim velocityAlongNormal As Single = Vector2.Dot(vertex.velocity, normal)
        If velocityAlongNormal >= 0 Then
            Return False
        End If
        If vertex.modifiable Then
            vertex.velocity += normal * (-(1 + coeffcientOfRestitution) * velocityAlongNormal)
        End If
        Return True
    End Function

End Class
