' A drawable ball with a radius and colour, plus the collision response between two balls. draw
' renders the circle with its velocity vector in cyan and its acceleration vector in green.
' handleCollisionImpulse rejects pairs first by axis gaps, then by squared distance. It moves
' overlapping balls apart about their midpoint and then applies an impulse along the line of
' centres with restitution 0.8, since the 1.8 factor is 1 + e.
Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing

Public Class Sphere
    Inherits PhysicalObject
    Public radius As Single
    Public color As Color = Color.White

    Sub New(ByVal color As Color)
        Me.color = color
    End Sub

    Public Overrides Sub draw()
        graphics.drawCircle(positionVector.X, positionVector.Y, radius, color)
        graphics.drawVector(positionVector, velocity, Color.Cyan)
        graphics.drawVector(positionVector, acceleration, Color.LimeGreen)
    End Sub

    Shared Sub handleCollisionImpulse(ByVal object1 As Sphere, ByVal object2 As Sphere)
        Dim un As Vector2
        Dim magnitude As Single

        ' The per-axis tests reject distant pairs without any multiplication.
        If Math.Abs(object1.positionVector.X - object2.positionVector.X) > object1.radius + object2.radius Then
            Exit Sub
        End If
        If Math.Abs(object1.positionVector.Y - object2.positionVector.Y) > object1.radius + object2.radius Then
            Exit Sub
        End If


        Dim distanceSQ As Single = (object1.positionVector.X - object2.positionVector.X) * (object1.positionVector.X - object2.positionVector.X) + (object1.positionVector.Y - object2.positionVector.Y) * (object1.positionVector.Y - object2.positionVector.Y)

        If distanceSQ > (object1.radius + object2.radius) * (object1.radius + object2.radius) Then
            Exit Sub
        ElseIf distanceSQ < (object1.radius + object2.radius) * (object1.radius + object2.radius) Then

            Dim correction As Vector2
            Dim midpoint As Vector2
            Dim correction2 As Vector2

            correction = Vector2.Subtract(object2.positionVector, object1.positionVector)
            correction.Normalize()
            midpoint = Vector2.Add(object1.positionVector, object2.positionVector)
            midpoint = Vector2.Multiply(midpoint, 0.5F)
            correction2 = Vector2.Multiply(correction, -object1.radius)
            correction = Vector2.Multiply(correction, object2.radius)

            object1.positionVector = Vector2.Add(midpoint, correction2)
            object2.positionVector = Vector2.Add(midpoint, correction)
        End If

        Dim relativeVelocity As Vector2
        Dim impulse As Single
        Dim denom As Single

        un.X = object2.positionVector.X - object1.positionVector.X
        un.Y = object2.positionVector.Y - object1.positionVector.Y
        un.Normalize()

        relativeVelocity = Vector2.Subtract(object1.velocity, object2.velocity)
        magnitude = Vector2.Dot(relativeVelocity, un)
        denom = Vector2.Dot(un, un)

        ' Example: equal unit masses, v1 = (1,0), v2 = (-1,0), un = (1,0) give magnitude 2 and
        ' impulse -1.8, so the balls leave at -0.8 and 0.8.
        impulse = CSng(-1.8 * magnitude / (denom * (1 / object1.mass + 1 / object2.mass)))

        object1.velocity = Vector2.Add(object1.velocity, Vector2.Multiply(un, impulse / object1.mass))
        object2.velocity = Vector2.Add(object2.velocity, Vector2.Multiply(un, -impulse / object2.mass))

    End Sub

End Class
