''' <summary>The rules that the frame loop rests on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Unit mass and unit radius on the x axis, so two of these spheres touch when their centres
    ''' are 2 apart.
    ''' </summary>
    Private Shared Function NewSphere(ByVal x As Single, ByVal vx As Single) As Sphere
        Return New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(x, 0), .velocity = New Vector2(vx, 0)}
    End Function

    <Fact>
    Public Sub SphereImpulseBouncesEqualMassesWithRestitutionAndUndoesOverlapFromTheMidpoint()
        ' Touching spheres close at speed 2; afterwards they part at 0.8 + 0.8 = 1.6, which is 0.8
        ' of the closing speed, split evenly because the masses are equal.
        Dim left As Sphere = NewSphere(0, 1), right As Sphere = NewSphere(2, -1)
        Sphere.handleCollisionImpulse(left, right)
        Assert.Equal(-0.8F, left.velocity.X, 4)
        Assert.Equal(0.8F, right.velocity.X, 4)

        left = NewSphere(0, 1)
        ' Centres 1 apart overlap by 1; both spheres are pushed out from the midpoint 0.5 to -0.5
        ' and 1.5, exactly 2 apart.
        right = NewSphere(1, -1)
        Sphere.handleCollisionImpulse(left, right)
        Assert.Equal(-0.5F, left.positionVector.X, 4)
        Assert.Equal(1.5F, right.positionVector.X, 4)

        left = NewSphere(0, 1)
        ' Centres 3 apart leave a gap of 1, so the velocities must stay exactly as they were.
        right = NewSphere(3, -1)
        Sphere.handleCollisionImpulse(left, right)
        Assert.Equal(1.0F, left.velocity.X)
        Assert.Equal(-1.0F, right.velocity.X)
    End Sub

    <Fact>
    Public Sub BeamImpulseReflectsOnlyASphereThatApproachesWithinItsRadiusBetweenTheEnds()
        Dim floor As New Beam(New Vector2(0, 0), New Vector2(10, 0))
        ' The centre sits one radius above the beam, moving down at 5; it comes back up at 4,
        ' which is 0.8 of 5.
        Dim touching As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(5, 1), .velocity = New Vector2(0, -5)}
        Beam.handleCollisionImpulse(touching, floor)
        Assert.Equal(4.0F, touching.velocity.Y, 4)

        Dim above As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(5, 3), .velocity = New Vector2(0, -5)}
        Beam.handleCollisionImpulse(above, floor)
        Assert.Equal(-5.0F, above.velocity.Y)
        Assert.Equal(3.0F, above.positionVector.Y)

        ' At x = 11.5 the sphere is past the end at x = 10, and its distance to the end point (10,
        ' 0) is about 1.58, more than its radius.
        Dim beyondTheEnd As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(11.5, 0.5), .velocity = New Vector2(0, -5)}
        Beam.handleCollisionImpulse(beyondTheEnd, floor)
        Assert.Equal(-5.0F, beyondTheEnd.velocity.Y)

        ' The overlap is 0.5 but the sphere moves away, so neither its velocity nor its position
        ' may change.
        Dim leaving As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(5, 0.5), .velocity = New Vector2(0, 5)}
        Beam.handleCollisionImpulse(leaving, floor)
        Assert.Equal(5.0F, leaving.velocity.Y)
        Assert.Equal(0.5F, leaving.positionVector.Y)

        ' A sphere moving mostly sideways is still pushed out to y = 1, and its x stays at 5, so
        ' the correction runs only along the beam's normal.
        Dim sliding As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(5, 0.5), .velocity = New Vector2(-5, -0.1F)}
        Beam.handleCollisionImpulse(sliding, floor)
        Assert.Equal(New Vector2(5, 1), sliding.positionVector)

        ' A sphere with zero velocity that overlaps the beam is left where it is.
        Dim resting As New Sphere(Color.White) With {.mass = 1, .radius = 1, .positionVector = New Vector2(5, 0.5)}
        Beam.handleCollisionImpulse(resting, floor)
        Assert.Equal(New Vector2(5, 0.5), resting.positionVector)
    End Sub

    <Fact>
    Public Sub TheParabolicMeetingPointIsMarkedOnlyWhenBothAxesLineUpAtOnce()
        ' The world spans -10000 to 10000 on both axes over 2000 by 1000 pixels, so pixel (1000,
        ' 500) is the world origin and world (10, 10) lies within about a pixel of it.
        PhysicalObject.graphics = New GraphicsHandler(New Control(), New Rectangle(0, 0, 2000, 1000))
        Dim canvas As Bitmap = FormHarness.Canvas(PhysicalObject.graphics.surfaceSecondary)
        Dim markedNearTheOrigin = Function(velocity1 As Vector2, position2 As Vector2) As Boolean
                                      PhysicalObject.graphics.blankSecondarySurface()
                                      ' With velocity (1, 1) and target (10, 10), both axes meet
                                      ' at t = 10; with target (10, 5), x meets at t = 10 but y at
                                      ' t = 5; with velocity (1, 0), y never meets.
                                      PhysicalObject.drawParabolicCollisionPoint(New PhysicalObject() With {.velocity = velocity1}, New PhysicalObject() With {.positionVector = position2})
                                      Return canvas.GetPixel(1000, 500).ToArgb() = Color.White.ToArgb()
                                  End Function

        Assert.True(markedNearTheOrigin(New Vector2(1, 1), New Vector2(10, 10)))
        Assert.False(markedNearTheOrigin(New Vector2(1, 1), New Vector2(10, 5)))
        Assert.False(markedNearTheOrigin(New Vector2(1, 0), New Vector2(10, 5)))
    End Sub

    <Fact>
    Public Sub CalculatePositionMovesByTheVelocityItHasJustUpdated()
        Dim body As New PhysicalObject()
        body.applyForce(New Vector2(0, -10))
        ' The velocity becomes -10 × 0.1 = -1, and the position moves by that new velocity times
        ' 0.1, giving -0.1; moving by the old, zero velocity would leave it at 0.
        body.calculatePosition(0.1F)
        Assert.Equal(-1.0F, body.velocity.Y, 4)
        Assert.Equal(-0.1F, body.positionVector.Y, 4)
    End Sub

    <Fact>
    Public Sub TheWorldMapsOntoTheWindowWithYUp()
        Dim handler As New GraphicsHandler(New Control(), New Rectangle(0, 0, 800, 600))
        ' The conversions are private, so they are called through reflection.
        Dim toPixel = Function(name As String, value As Single) CInt(GetType(GraphicsHandler).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(handler, New Object() {value}))
        Assert.Equal(0, toPixel("internalXtoExternal", -10000))
        Assert.Equal(400, toPixel("internalXtoExternal", 0))
        ' World y = 10000 maps to pixel row 0 and -10000 to row 600, so y grows upward on screen.
        Assert.Equal(0, toPixel("internalYtoExternal", 10000))
        Assert.Equal(600, toPixel("internalYtoExternal", -10000))
    End Sub

End Class
