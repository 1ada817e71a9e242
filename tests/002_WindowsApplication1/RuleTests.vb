''' <summary>The rules that the frame loop rests on.</summary>
Public Class RuleTests

    Private Shared Function NewSphere(ByVal x As Single, ByVal y As Single, ByVal vx As Single, ByVal vy As Single) As Sphere
        Return New Sphere With {.mass = 1, .radius = 1, .positionVector = New Vector2(x, y), .velocity = New Vector2(vx, vy)}
    End Function

    <Fact>
    Public Sub HandleCollisionSwapsTheVelocitiesOfEqualMassesThatTouchOnly()
        ' The centres are 1 apart, so the spheres overlap, and the whole velocity vectors swap, y
        ' components included, not just the parts along the line of centres.
        Dim left As Sphere = NewSphere(0, 0, 1, 2), right As Sphere = NewSphere(1, 0, -3, 0)
        left.handleCollision(left, right)
        Assert.Equal(New Vector2(-3, 0), left.velocity)
        Assert.Equal(New Vector2(1, 2), right.velocity)

        Dim apart As Sphere = NewSphere(5, 0, -3, 0)
        ' Sphere apart is 5 away, so nothing changes; left still has the (-3, 0) it took in the
        ' swap above.
        left.handleCollision(left, apart)
        Assert.Equal(New Vector2(-3, 0), left.velocity)
        Assert.Equal(New Vector2(-3, 0), apart.velocity)
    End Sub

    <Fact>
    Public Sub HandleCollisionImpulseBouncesElasticallyAlongTheLineOfCentres()
        ' The centres lie along (1, 1); the part of (1, 0) along that line is (0.5, 0.5), which
        ' passes fully to the still sphere, leaving (0.5, -0.5).
        Dim moving As Sphere = NewSphere(0, 0, 1, 0), still As Sphere = NewSphere(1, 1, 0, 0)
        moving.handleCollisionImpulse(moving, still)
        Assert.Equal(0.5F, moving.velocity.X, 4)
        Assert.Equal(-0.5F, moving.velocity.Y, 4)
        Assert.Equal(0.5F, still.velocity.X, 4)
        Assert.Equal(0.5F, still.velocity.Y, 4)
    End Sub

    <Fact>
    Public Sub BeamImpulseReflectsWithRestitutionWhateverTheBeamsLengthAndOnlyAnApproachingSphereWithinTheRadiusBetweenTheEnds()
        For Each length As Single In New Single() {10, 100}
            ' A mass of 1e9 makes the beam effectively immovable; for both lengths the sphere sits
            ' 2 from the right end and must bounce back at 4.
            Dim floor As New Beam(New Vector2(0, 0), New Vector2(length, 0)) With {.mass = 1000000000.0}
            Dim nearTheRightEnd As Sphere = NewSphere(length - 2, 1, 0, -5)
            floor.handleCollisionImpulse(nearTheRightEnd, floor)
            Assert.Equal(4.0F, nearTheRightEnd.velocity.Y, 4)
        Next

        Dim beam As New Beam(New Vector2(0, 0), New Vector2(10, 0)) With {.mass = 1000000000.0}
        Dim overlapping As Sphere = NewSphere(5, 0.5, 0, -5)
        ' The overlap of 0.5 is undone by moving the centre up to y = 1.
        beam.handleCollisionImpulse(overlapping, beam)
        Assert.Equal(1.0F, overlapping.positionVector.Y, 4)

        Dim above As Sphere = NewSphere(5, 3, 0, -5)
        beam.handleCollisionImpulse(above, beam)
        Assert.Equal(-5.0F, above.velocity.Y)

        Dim beyondTheEnd As Sphere = NewSphere(11.5, 0.5, 0, -5)
        beam.handleCollisionImpulse(beyondTheEnd, beam)
        Assert.Equal(-5.0F, beyondTheEnd.velocity.Y)

        Dim leaving As Sphere = NewSphere(5, 0.5, 0, 5)
        beam.handleCollisionImpulse(leaving, beam)
        Assert.Equal(5.0F, leaving.velocity.Y)
    End Sub

    <Fact>
    Public Sub CalculatePositionMovesByTheVelocityItHasJustUpdated()
        Dim body As New PhysicalObject()
        body.applyForce(New Vector2(0, -10))
        ' Here the step is passed as a Double; the expected numbers are the same as in 001.
        body.calculatePosition(0.1)
        Assert.Equal(-1.0F, body.velocity.Y, 4)
        Assert.Equal(-0.1F, body.positionVector.Y, 4)
    End Sub

End Class
