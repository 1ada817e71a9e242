''' <summary>The rules that the drawing and the two loops rest on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Each test gets a fresh instance, so the shared registry starts empty; bodies from other
    ''' tests would otherwise take part in collisions and previews.
    ''' </summary>
    Public Sub New()
        PhysicalBody.globalObjectsRegistry.Clear()
    End Sub

    Private Shared Function NewVertex(ByVal x As Single, ByVal y As Single, ByVal vx As Single, ByVal vy As Single) As Vertex
        ' Radius 100 and unit mass; the box is recomputed after the initializer has set the
        ' position and radius.
        Dim body As New Vertex(Color.White) With {.mass = 1, .radius = 100, .positionVector = New Vector2(x, y), .velocity = New Vector2(vx, vy)}
        body.recalculateBoundingBox()
        Return body
    End Function

    Private Shared Function NewFloor() As Edge
        ' A floor from -1000 to 1000 along x, with the normal set so that vertices above it, at
        ' positive y, bounce off.
        Return New Edge(New Vector2(-1000, 0), New Vector2(1000, 0)) With {.leftHandedNormal = True}
    End Function

    Private Shared Function NewHandler() As GraphicsHandler
        ' 200 by 100 pixels over -10000 to 10000 on both axes.
        Return New GraphicsHandler(New Control(), New Rectangle(0, 0, 200, 100), New InternalDimensions(-10000, 10000, -10000, 10000))
    End Function

    <Fact>
    Public Sub TheWorldMapsOntoTheWindowFromXMinWithYFlipped()
        Dim handler As GraphicsHandler = NewHandler()
        Dim toPixel = Function(name As String, value As Single) CInt(GetType(GraphicsHandler).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(handler, New Object() {value}))
        Assert.Equal(0, toPixel("internalXtoExternal", -10000))
        ' (5000 + 10000) / 20000 × 200 = 150, and for y, (10000 - (-5000)) / 20000 × 100 = 75.
        Assert.Equal(150, toPixel("internalXtoExternal", 5000))
        Assert.Equal(0, toPixel("internalYtoExternal", 10000))
        Assert.Equal(75, toPixel("internalYtoExternal", -5000))
    End Sub

    <Fact>
    Public Sub ACircleIsSkippedWhenItsCentreIsOffScreen()
        Dim handler As GraphicsHandler = NewHandler()
        Dim canvas As Bitmap = FormHarness.Canvas(handler.surfaceSecondary)
        handler.surfaceSecondary.ColorFill(Color.Black)

        ' Centre x = 10500 is past the right edge at 10000, so nothing is drawn even though the
        ' radius of 3000 would reach pixel 199.
        handler.drawCircle(10500, 0, 3000, Color.Red)
        Assert.Equal(Color.Black.ToArgb(), canvas.GetPixel(199, 50).ToArgb())

        handler.drawCircle(9500, 0, 3000, Color.Red)
        ' Pixel 199 is about 400 world units inside the rim of this circle, so red there also
        ' shows that circles are filled.
        Assert.Equal(Color.Red.ToArgb(), canvas.GetPixel(199, 50).ToArgb())
    End Sub

    <Fact>
    Public Sub ARectangleFillsFromItsFirstCornerToItsSecond()
        Dim handler As GraphicsHandler = NewHandler()
        Dim canvas As Bitmap = FormHarness.Canvas(handler.surfaceSecondary)
        handler.surfaceSecondary.ColorFill(Color.Black)
        ' Read as width and height, the box would reach (110, 50) and cover (100, 45); black there
        ' shows the four numbers are two corners. Red at (55, 25) shows they are pixels, since
        ' world 50 would land near pixel 100.
        handler.drawRectangle(50, 20, 60, 30, Color.Red)
        Assert.Equal(Color.Red.ToArgb(), canvas.GetPixel(55, 25).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), canvas.GetPixel(100, 45).ToArgb())
    End Sub

    <Fact>
    Public Sub TheParabolicMeetingPointIsMarkedOnlyWhenBothAxesLineUpAtOnce()
        PhysicalBody.graphics = New GraphicsHandler(New Control(), New Rectangle(0, 0, 2000, 1000), New InternalDimensions(-10000, 10000, -10000, 10000))
        Dim canvas As Bitmap = FormHarness.Canvas(PhysicalBody.graphics.surfaceSecondary)
        Dim markedNearTheOrigin = Function(velocity1 As Vector2, position2 As Vector2) As Boolean
                                      PhysicalBody.graphics.surfaceSecondary.ColorFill(Color.Black)
                                      ' Same cases as the 001 test, built as vertices: (1, 1)
                                      ' toward (10, 10) meets on both axes at t = 10; the other
                                      ' two meet at different times or never.
                                      PhysicalBody.drawParabolicCollisionPoint(NewVertex(0, 0, velocity1.X, velocity1.Y), NewVertex(position2.X, position2.Y, 0, 0))
                                      Return canvas.GetPixel(1000, 500).ToArgb() = Color.White.ToArgb()
                                  End Function

        Assert.True(markedNearTheOrigin(New Vector2(1, 1), New Vector2(10, 10)))
        Assert.False(markedNearTheOrigin(New Vector2(1, 1), New Vector2(10, 5)))
        Assert.False(markedNearTheOrigin(New Vector2(1, 0), New Vector2(10, 5)))
    End Sub

    <Fact>
    Public Sub ThePathPreviewUsesTheBodysOwnSizeAndLeavesAFixedBodyFixed()
        PhysicalBody.graphics = NewHandler()
        ' The centres are 400 apart in y, more than the summed radii of 200, so a phantom of the
        ' mover's own size passes by and keeps y = 0.
        Dim mover As Vertex = NewVertex(0, 0, 1000, 0), fixedBody As Vertex = NewVertex(1000, 400, 0, 0)
        fixedBody.modifiable = False
        mover.drawTrajectory2(0.016, 60, 6)

        ' The preview leaves its phantom bodies in the shared registry, where this finds the first
        ' one.
        Dim phantom As PhysicalBody = PhysicalBody.globalObjectsRegistry.First(Function(b) b.isPhantom)
        Assert.Equal(0.0F, phantom.positionVector.Y)
        Assert.False(fixedBody.modifiable)
    End Sub

    <Fact>
    Public Sub VertexCollisionDropsContactsRestsWhenSlowAndBouncesWhenFast()
        Dim incident As Vertex = NewVertex(0, 0, 50, 0), apart As Vertex = NewVertex(500, 0, 0, 0)
        incident.addContact(New Contact With {.contactingBody = apart})
        ' The bodies are 500 apart, more than 200, so the stale contact is dropped and no bounce
        ' is reported.
        Assert.False(Vertex.handleCollision(incident, apart))
        Assert.Empty(incident.contacts)

        Dim touching As Vertex = NewVertex(150, 0, 0, 0)
        incident.acceleration = New Vector2(10, 0)
        ' There is an overlap of 50 with a slow approach of 50 plus a push of (10, 0) toward the
        ' other body; the bodies become mutual contacts and incident stops rather than bounces.
        Assert.False(Vertex.handleCollision(incident, touching))
        Assert.True(incident.contactsBody(touching) And touching.contactsBody(incident))
        Assert.Equal(0.0F, incident.velocity.X)

        Dim fast As Vertex = NewVertex(0, 300, 1000, 0), hit As Vertex = NewVertex(150, 300, 0, 0)
        Assert.True(Vertex.handleCollision(fast, hit))
        ' Momentum is kept: 100 + 900 = 1000; they part at 800, which is 0.8 of the closing speed.
        Assert.Equal(100.0F, fast.velocity.X, 2)
        Assert.Equal(900.0F, hit.velocity.X, 2)

        ' These sit at y = 600, clear of the earlier pairs, which are all still in the registry.
        Dim heavy As Vertex = NewVertex(0, 600, 1000, 0), wall As Vertex = NewVertex(150, 600, 0, 0)
        wall.modifiable = False
        Assert.True(Vertex.handleCollision(heavy, wall))
        ' A body that cannot be modified acts as immovable: heavy returns at -0.8 × 1000 and the
        ' wall stays at 0.
        Assert.Equal(-800.0F, heavy.velocity.X, 2)
        Assert.Equal(0.0F, wall.velocity.X)
    End Sub

    <Fact>
    Public Sub EdgeCollisionBouncesAnApproachingVertexAndUndoesItsOverlap()
        Dim floor As Edge = NewFloor()
        floor.modifiable = False
        Dim falling As Vertex = NewVertex(0, 90, 0, -500)
        ' An overlap of 10 is undone to y = 100, and the downward 500 returns as 0.8 × 500 = 400.
        Assert.True(Edge.handleCollision(falling, floor))
        Assert.Equal(100.0F, falling.positionVector.Y, 3)
        Assert.Equal(400.0F, falling.velocity.Y, 3)

        Dim rising As Vertex = NewVertex(0, 90, 0, 500)
        ' A vertex moving away keeps its velocity and no bounce is reported.
        Assert.False(Edge.handleCollision(rising, floor))
        Assert.Equal(500.0F, rising.velocity.Y)

        Dim above As Vertex = NewVertex(0, 200, 0, -500)
        Assert.False(Edge.handleCollision(above, floor))
        Assert.Equal(200.0F, above.positionVector.Y)

        Dim fixedBody As Vertex = NewVertex(0, 90, 0, -500)
        fixedBody.modifiable = False
        ' The bounce is still reported, but the fixed body's velocity is left at -500.
        Assert.True(Edge.handleCollision(fixedBody, floor))
        Assert.Equal(-500.0F, fixedBody.velocity.Y)
    End Sub

    <Fact>
    Public Sub GenericCollisionPutsTheRoundBodyFirst()
        Dim falling As Vertex = NewVertex(0, 90, 0, -500)
        ' Given the edge first, the generic call still gives the same 400 as Edge.handleCollision
        ' with the vertex first.
        Assert.True(PhysicalBody.handleCollisionGeneric(NewFloor(), falling))
        Assert.Equal(400.0F, falling.velocity.Y, 3)

        Dim ellipse As New Ellipse(Color.White) With {.mass = 1, .radius = 100, .positionVector = New Vector2(0, 90), .velocity = New Vector2(0, -500)}
        Dim beam As New Beam(New Vector2(-1000, 0), New Vector2(1000, 0)) With {.leftHandedNormal = True}
        Assert.True(PhysicalBody.handleCollisionGeneric(ellipse, beam))
        Assert.True(PhysicalBody.handleCollisionGeneric(beam, NewVertex(0, 90, 0, -500)))

        ' A body paired with itself never collides.
        Assert.False(PhysicalBody.handleCollisionGeneric(falling, falling))
    End Sub

    <Fact>
    Public Sub AdvancePositionHalvesItsStepWhileTheTrialStepBounces()
        ' The floor is not kept, but it still matters: the 120 case stops at 112 only because of
        ' it, as the 5000 case shows.
        NewFloor()
        Dim falling As Vertex = NewVertex(0, 120, 0, -2000)
        falling.advancePosition(0.016)
        ' A full step would move 2000 × 0.016 = 32, down to 88, which overlaps the floor by 12;
        ' 112 is a move of 8, a quarter of the step.
        Assert.Equal(112.0F, falling.positionVector.Y, 3)

        Dim free As Vertex = NewVertex(0, 5000, 0, -2000)
        free.advancePosition(0.016)
        Assert.Equal(4968.0F, free.positionVector.Y, 3)

        free.positionVector = New Vector2(500, 120)
        free.velocity = New Vector2(0, -2000)
        free.advancePosition(0.016)
        ' At x = 500 the body is still over the floor, which spans -1000 to 1000, so it gets the
        ' same 112.
        Assert.Equal(112.0F, free.positionVector.Y, 3)
    End Sub

    <Fact>
    Public Sub AForceOnAnEllipseOffItsCentreAddsTorqueAndASteadySpin()
        Dim ellipse As New Ellipse(Color.White) With {.mass = 1, .radius = 100}
        ' Force (0, 2) at offset (1, 0) gives torque 1 × 2 - 0 × 0 = 2 and, with mass 1,
        ' acceleration 2.
        ellipse.applyForce(New Vector2(0, 2), New Vector2(1, 0))
        Assert.Equal(2.0F, ellipse.torque)
        Assert.Equal(2.0F, ellipse.acceleration.Y)

        ellipse.advancePosition(0.016)
        Dim spin As Single = ellipse.angularVelocity
        PhysicalBody.allForcesReset()
        ellipse.advancePosition(0.016)
        Assert.NotEqual(0.0F, spin)
        ' With all forces cleared, the next step leaves a nonzero spin unchanged, so no torque and
        ' no damping remain.
        Assert.Equal(spin, ellipse.angularVelocity)
    End Sub

    <Fact>
    Public Sub RotateVectorTurnsAnticlockwise()
        Dim vector As New Vector2(1, 0)
        ' The vector is changed in place: a quarter turn takes (1, 0) to (0, 1), checked to 5
        ' places because of float rounding.
        PhysicalBody.rotateVector(vector, CSng(Math.PI / 2))
        Assert.Equal(0.0F, vector.X, 5)
        Assert.Equal(1.0F, vector.Y, 5)
    End Sub

End Class
