' Holds mass, velocity, position and an acceleration that applyForce adds to directly, without
' dividing by mass. calculatePosition moves by one step, updating velocity first so the position
' uses the new velocity.
Imports Microsoft.DirectX

Public Class PhysicalObject
    Public centerOfMass As Vector2
    Public mass As Double
    Public velocity As Vector2
    Public positionVector As Vector2
    Public acceleration As Vector2

    Public Sub applyForce(ByVal force As Vector2)
        acceleration.X = acceleration.X + force.X
        acceleration.Y = acceleration.Y + force.Y
    End Sub

    Public Sub calculatePosition(ByVal deltaTime As Double)
        velocity.X = CSng(velocity.X + acceleration.X * deltaTime)
        velocity.Y = CSng(velocity.Y + acceleration.Y * deltaTime)
        positionVector.X = CSng(positionVector.X + velocity.X * deltaTime)
        positionVector.Y = CSng(positionVector.Y + velocity.Y * deltaTime)
    End Sub
End Class
