Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw

''' <summary>
''' Fixed segment from leftPoint to rightPoint that spheres bounce off.
''' </summary>
Public Class Beam
    Inherits PhysicalObject
    Public leftPoint As Vector2
    Public rightPoint As Vector2
    Public length As Single
    Public leftToRightVec As Vector2


    Sub New(ByVal left As Vector2, ByVal right As Vector2)
        leftPoint = left
        rightPoint = right
        leftToRightVec = Vector2.Subtract(right, left)   'From left to right
        ' length divides the distance below, so the two ends must differ.
        length = Vector2.Length(leftToRightVec)
    End Sub


    Shared Sub handleCollisionImpulse(ByVal object1 As Sphere, ByVal object2 As Beam)

        Dim dxLeft As Single = object1.positionVector.X - object2.leftPoint.X
        Dim dyLeft As Single = object1.positionVector.Y - object2.leftPoint.Y
        Dim dxRight As Single = object2.rightPoint.X - object1.positionVector.X
        Dim dyRight As Single = object2.rightPoint.Y - object1.positionVector.Y

        ' Perpendicular distance to the line through the beam; e.g. beam (0,0)-(10,0), sphere
        ' (5,3): |-15 - 15| / 10 = 3. A centre beyond either end projects outside 0..length^2.
        Dim distance As Single = Math.Abs(dxLeft * dyRight - dxRight * dyLeft) / object2.length
        Dim projection As Single = dxLeft * object2.leftToRightVec.X + dyLeft * object2.leftToRightVec.Y
        Dim beamNormal As Vector2


        'No Collision
        If distance > object1.radius Or projection < 0 Or projection > object2.length * object2.length Then
        Else
            ' The beam direction turned a quarter turn. Its sign does not matter, because the
            ' impulse is taken along its dot product.
            beamNormal = New Vector2(object2.rightPoint.Y - object2.leftPoint.Y, -object2.rightPoint.X + object2.leftPoint.X)
            beamNormal.Normalize()
            ' A sphere already moving away from the beam's line is left as it is.
            If Vector2.Dot(object1.velocity, beamNormal) * (dxLeft * beamNormal.X + dyLeft * beamNormal.Y) > 0 Then
                Exit Sub
            End If

            'Partial Collision, pushed back only when the sphere moves
            If distance < object1.radius And Vector2.Length(object1.velocity) > 0 Then
                ' The sphere is pushed out along the beam's normal, to the side of its centre, by the overlap depth.
                Dim correction As Vector2 = Vector2.Multiply(beamNormal, Math.Sign(dxLeft * beamNormal.X + dyLeft * beamNormal.Y) * (object1.radius - distance))
                object1.positionVector = Vector2.Add(object1.positionVector, correction)

            End If

            'object 2 is infinitely massive
            Dim v1 As Vector2 = object1.velocity

            Dim dotProduct As Single = Vector2.Dot(v1, beamNormal)
            Dim denom As Single = Vector2.Dot(beamNormal, beamNormal)
            ' 1.8 is 1 plus restitution 0.8, with the beam immovable; e.g. v.n = -5 becomes +4.
            Dim impulse As Single = CSng(-1.8 * dotProduct / (denom * (1 / object1.mass)))

            object1.velocity = Vector2.Add(object1.velocity, Vector2.Multiply(beamNormal, impulse / object1.mass))
        End If
    End Sub

End Class
