' Builds the graphics handler and keyboard reader for a control, then runs the whole simulation
' from the constructor. Each frame polls the keyboard, clears the back surface, moves every sphere
' one fixed step, resolves sphere-sphere and sphere-beam contacts, draws the spheres and flips.
' Regaining focus swaps in a fresh GraphicsHandler.
Partial Public Class Controller
    Private target As Control
    Public graphics As GraphicsHandler
    Private nativeRectangle As Rectangle
    Private keyboardInput As KeyboardEngine

    Public Sub New(ByVal RenderTarget As Control, ByVal NativeSize As Rectangle)
        target = RenderTarget
        nativeRectangle = NativeSize
        AddHandler target.GotFocus, AddressOf Restore
        graphics = New GraphicsHandler(target, nativeRectangle)
        keyboardInput = New KeyboardEngine(RenderTarget)
        ' The loop starts inside the constructor, so the caller waits until the window closes.
        ' Events are pumped only by the loop's DoEvents calls.
        ProcessLoop()
    End Sub

    Private Sub Restore(ByVal sender As Object, ByVal e As EventArgs)
        ' The replacement handler brings a new device, clipper and surfaces, so callers must not
        ' keep references to the old ones.
        graphics.graphicsDevice.Dispose()
        graphics = New GraphicsHandler(target, nativeRectangle)
    End Sub

    ''' <summary>
    ''' The frame loop, run until the window closes. Gravity is applied once, since applyForce
    ''' accumulates. The keyboard is held exclusively, so Escape closes the window.
    ''' </summary>
    Private Sub ProcessLoop()
        ' A fixed step, independent of how long a frame really took.
        Const deltaTime As Double = 0.016
        Dim spheres() As Sphere = { _
            New Sphere With {.mass = 1, .radius = 600, .positionVector = New Vector2(-6000, 6000), .velocity = New Vector2(3000, 0)}, _
            New Sphere With {.mass = 2, .radius = 800, .positionVector = New Vector2(4000, 7000), .velocity = New Vector2(-2500, 1000)}, _
            New Sphere With {.mass = 1, .radius = 500, .positionVector = New Vector2(0, 2000), .velocity = New Vector2(1500, 3000)}}
        ' The beams close the edges of the world; their great mass keeps them all but still.
        Dim beams() As Beam = { _
            New Beam(New Vector2(-9500, -9500), New Vector2(9500, -9500)) With {.mass = 1000000000.0}, _
            New Beam(New Vector2(-9500, 9500), New Vector2(9500, 9500)) With {.mass = 1000000000.0}, _
            New Beam(New Vector2(-9500, -9500), New Vector2(-9500, 9500)) With {.mass = 1000000000.0}, _
            New Beam(New Vector2(9500, -9500), New Vector2(9500, 9500)) With {.mass = 1000000000.0}}

        For Each body As Sphere In spheres
            body.applyForce(New Vector2(0, -2000))
        Next

        Do While target.Created
            ' Unfocused, each pass still polls and advances one step, but only about once a
            ' second.
            If Not target.Focused Then
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
            End If

            keyboardInput.Poll()
            If keyboardInput.KeyPress(DirectInput.Key.Escape) Then
                target.FindForm().Close()
                Exit Do
            End If

            graphics.blankSecondarySurface()
            For Each body As Sphere In spheres
                body.calculatePosition(deltaTime)
            Next
            ' j starts after i, so each sphere pair is resolved once per frame, and every sphere
            ' meets every beam once.
            For i As Integer = 0 To spheres.Length - 1
                For j As Integer = i + 1 To spheres.Length - 1
                    spheres(i).handleCollisionImpulse(spheres(i), spheres(j))
                Next
                For Each edge As Beam In beams
                    edge.handleCollisionImpulse(spheres(i), edge)
                Next
            Next
            For Each body As Sphere In spheres
                ' The radius is in world units; drawPoint scales it to pixels.
                graphics.drawPoint(body.positionVector.X, body.positionVector.Y, CInt(body.radius))
            Next

            graphics.Flip()
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop
    End Sub
End Class
