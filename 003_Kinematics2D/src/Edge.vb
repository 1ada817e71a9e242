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

End Class
