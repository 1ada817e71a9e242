' Adds a radius to PhysicalObject and offers two ways to resolve an overlapping sphere pair.
' handleCollision applies the one-dimensional elastic formula to each axis separately.
' handleCollisionImpulse exchanges momentum only along the line between the centres.
Imports Microsoft.DirectX

Public Class Sphere
    Inherits PhysicalObject

    Public radius As Double

    Public Sub handleCollision(ByVal object1 As Sphere, ByVal object2 As Sphere)
        Dim distanceSq As Double = (object1.positionVector.X - object2.positionVector.X) ^ 2 + (object1.positionVector.Y - object2.positionVector.Y) ^ 2
        ' Compares squared distances to avoid a square root. Exactly touching spheres count as
        ' colliding.
        If distanceSq > (object1.radius + object2.radius) ^ 2 Then Exit Sub

        ' The old velocities are copied first because each sphere's new velocity needs the other's
        ' old one.
        Dim u1x As Double = object1.velocity.X
        Dim u1y As Double = object1.velocity.Y
        Dim u2x As Double = object2.velocity.X
        Dim u2y As Double = object2.velocity.Y
        ' With masses 1 and 2 and x speeds 3000 and -2500, this gives -4333.33 and 1166.67,
        ' keeping total momentum at -2000.
        object1.velocity.X = CSng((2 * object2.mass * u2x + u1x * (object1.mass - object2.mass)) / (object1.mass + object2.mass))
        object1.velocity.Y = CSng((2 * object2.mass * u2y + u1y * (object1.mass - object2.mass)) / (object1.mass + object2.mass))
        object2.velocity.X = CSng((2 * object1.mass * u1x + u2x * (object2.mass - object1.mass)) / (object1.mass + object2.mass))
        object2.velocity.Y = CSng((2 * object1.mass * u1y + u2y * (object2.mass - object1.mass)) / (object1.mass + object2.mass))
    End Sub

    Public Sub handleCollisionImpulse(ByVal object1 As Sphere, ByVal object2 As Sphere)
        Dim normal As Vector2
        Dim normalLengthSq As Double
        Dim distanceSq As Double = (object1.positionVector.X - object2.positionVector.X) ^ 2 + (object1.positionVector.Y - object2.positionVector.Y) ^ 2
        If distanceSq > (object1.radius + object2.radius) ^ 2 Then Exit Sub

        normal.X = object2.positionVector.X - object1.positionVector.X
        normal.Y = object2.positionVector.Y - object1.positionVector.Y
        Dim impulse As Double
        Dim relativeVelocity As Vector2 = Vector2.Subtract(object1.velocity, object2.velocity)
        Dim velocityAlongNormal As Double = Vector2.Dot(relativeVelocity, normal)
        normalLengthSq = Vector2.Dot(normal, normal)
        ' The normal is not normalised, hence the division by its squared length. The factor 2
        ' exactly reverses the relative speed along the normal. If the centres coincide, the
        ' normal is zero and the result is NaN.
        impulse = -2 * velocityAlongNormal / (normalLengthSq * (1.0 / object1.mass + 1.0 / object2.mass))
        object1.velocity = Vector2.Add(object1.velocity, Vector2.Multiply(normal, CSng(impulse / object1.mass)))
        object2.velocity = Vector2.Add(object2.velocity, Vector2.Multiply(normal, CSng(-impulse / object2.mass)))
    End Sub
End Class
