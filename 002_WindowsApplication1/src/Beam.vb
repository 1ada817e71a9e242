' Models a fixed straight segment that spheres bounce off. The constructor caches the segment
' vector and its length. handleCollisionImpulse uses those cached values to test a sphere for
' contact, then changes both bodies' velocities along the segment's normal and pushes the sphere
' clear.
Imports Microsoft.DirectX

Public Class Beam
    Inherits PhysicalObject

    Public leftPoint As Vector2
    Public rightPoint As Vector2
    Public length As Double
    Public leftToRightVec As Vector2

    ''' <summary>
    ''' leftToRightVec and length are set only here, so moving leftPoint or rightPoint afterwards
    ''' leaves them stale.
    ''' </summary>
    Public Sub New(ByVal left As Vector2, ByVal right As Vector2)
        leftPoint = left
        rightPoint = right
        leftToRightVec = Vector2.Subtract(right, left)
        length = Vector2.Length(leftToRightVec)
    End Sub

    Public Sub handleCollisionImpulse(ByVal object1 As Sphere, ByVal object2 As Beam)
        Dim dxLeft As Double = object1.positionVector.X - object2.leftPoint.X
        Dim dyLeft As Double = object1.positionVector.Y - object2.leftPoint.Y
        Dim dxRight As Double = object2.rightPoint.X - object1.positionVector.X
        Dim normal As Vector2
        Dim normalLengthSq As Double
        Dim dyRight As Double = object2.rightPoint.Y - object1.positionVector.Y
        ' The cross product divided by the length gives the centre's distance from the beam's
        ' infinite line. For the bottom beam and a centre at (0, -9000), that is 9500000 / 19000 =
        ' 500.
        Dim distance As Double = Math.Abs(dxLeft * dyRight - dxRight * dyLeft) / object2.length
        If distance > object1.radius Then Exit Sub

        Dim projection As Double
        Dim impulse As Double
        Dim relativePosition As Vector2 = Vector2.Subtract(object1.positionVector, object2.leftPoint)
        ' leftToRightVec is not normalised, so along the segment this dot product runs from 0 to
        ' length squared.
        projection = Vector2.Dot(relativePosition, object2.leftToRightVec)
        ' A centre beyond either end of the beam does not touch it.
        If projection < 0 Or projection > object2.length ^ 2 Then Exit Sub
        normal = New Vector2(object2.rightPoint.Y - object2.leftPoint.Y, -object2.rightPoint.X + object2.leftPoint.X)
        Dim relativeVelocity As Vector2 = Vector2.Subtract(object1.velocity, object2.velocity)
        Dim velocityAlongNormal As Double = Vector2.Dot(relativeVelocity, normal)
        ' A sphere already moving away from the beam's line keeps its velocity.
        If velocityAlongNormal * Vector2.Dot(relativePosition, normal) > 0 Then Exit Sub
        normalLengthSq = Vector2.Dot(normal, normal)
        ' The normal is as long as the beam, hence the division by its squared length. The factor
        ' 1.8 turns the relative normal speed into -0.8 times its old value.
        impulse = -1.8 * velocityAlongNormal / (normalLengthSq * (1.0 / object1.mass + 1.0 / object2.mass))
        object1.velocity = Vector2.Add(object1.velocity, Vector2.Multiply(normal, CSng(impulse / object1.mass)))
        object2.velocity = Vector2.Add(object2.velocity, Vector2.Multiply(normal, CSng(-impulse / object2.mass)))
        ' The sphere also leaves the beam along its normal, to the side of its centre, by the overlap depth.
        object1.positionVector = Vector2.Add(object1.positionVector, Vector2.Multiply(normal, CSng(Math.Sign(Vector2.Dot(relativePosition, normal)) * (object1.radius - distance) / object2.length)))
    End Sub
End Class
