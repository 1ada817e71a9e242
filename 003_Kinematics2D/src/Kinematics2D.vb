' Drives a small DirectDraw physics demo. Controller builds the graphics and keyboard handlers and
' shares the graphics handler with every body through PhysicalBody.graphics. It then runs a scene
' without gravity until Space is released, then a gravity loop until the window closes; its
' constructor returns only after both. Each frame polls keys, steps every body by a fixed 0.016,
' draws them and flips. BitmapObject keeps a surface built from a Bitmap that can be rebuilt and
' blitted.
Imports System.Windows.Forms
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing

Public Class BitmapObject
    Private sourceBitmap As Bitmap
    Private targetDevice As Device
    Private bitmapDimensions As Rectangle
    Private surfaceDescription As SurfaceDescription
    Private bitmapSurface As Surface
    Private drawingPosition As Point

    Public Sub New(ByVal bitmap As Bitmap, ByVal device As Device)
        sourceBitmap = bitmap
        targetDevice = device
        bitmapDimensions = New Rectangle(0, 0, bitmap.Width, bitmap.Height)
        restoreSurface()
    End Sub

    ''' <summary>
    ''' The position is stored, so later calls to the one-argument overload draw at the same place.
    ''' </summary>
    Public Sub drawBitmap(ByVal targetSurface As Surface, ByVal x As Integer, ByVal y As Integer)
        drawingPosition = New Point(x, y)
        drawBitmap(targetSurface)
    End Sub

    Public Sub drawBitmap(ByVal targetSurface As Surface)
        targetSurface.DrawFast(drawingPosition.X, drawingPosition.Y, bitmapSurface, bitmapDimensions, DrawFastFlags.Wait)
    End Sub

    ''' <summary>
    ''' Any old surface is disposed first, so this can be called again whenever the surface must be
    ''' rebuilt from the kept bitmap.
    ''' </summary>
    Public Sub restoreSurface()
        If bitmapSurface IsNot Nothing Then bitmapSurface.Dispose()
        surfaceDescription = New SurfaceDescription()
        With surfaceDescription
            .SurfaceCaps.OffScreenPlain = True
            .Width = bitmapDimensions.Width
            .Height = bitmapDimensions.Height
        End With
        bitmapSurface = New Surface(sourceBitmap, surfaceDescription, targetDevice)
    End Sub

End Class

Public Class Controller
    Public target As Control
    Public graphics As GraphicsHandler

    Private nativeRectangle As Rectangle
    Private keyboardEngine As KeyboardEngine
    Private bodies As New List(Of PhysicalBody)
    ''' <summary>
    ''' This is a fixed step: each frame advances the bodies by this amount, whatever time really
    ''' passed.
    ''' </summary>
    Private Const deltaTime As Single = 0.016

    Public Sub New(ByVal RenderTarget As Control, ByVal NativeSize As Rectangle)
        nativeRectangle = NativeSize
        target = RenderTarget
        AddHandler target.GotFocus, AddressOf Me.Restore
        graphics = New GraphicsHandler(target, nativeRectangle, New InternalDimensions(-10000, 10000, -10000, 10000))
        keyboardEngine = New KeyboardEngine(RenderTarget)
        PhysicalBody.graphics = graphics
        collisionLoop()
        gravityLoop()
    End Sub

    Private Sub controlLoop()
        ' Presents frames until the window closes, idling a second per pass while unfocused.
        Do While (target.Created)
            If (Not target.Focused) Then
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
            End If
            graphics.Flip()
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Runs on every GotFocus. PhysicalBody.graphics is reassigned so the bodies draw through the
    ''' new handler, and the internal coordinate range carries over.
    ''' </summary>
    Sub Restore(ByVal sender As Object, ByVal e As System.EventArgs)
        graphics.graphicsDevice.Dispose()
        graphics = New GraphicsHandler(target, nativeRectangle, graphics.internalRectangle)
        PhysicalBody.graphics = graphics
    End Sub

    ''' <summary>
    ''' Builds the scene and runs it without gravity, until the window closes or Space is released.
    ''' Bodies and phantoms join the registry as they are built, so the loops walk their own list.
    ''' </summary>
    Private Sub collisionLoop()
        ' Order matters, because the loops use bodies(0) and bodies(1), the red and yellow
        ' vertices, by index.
        bodies.Add(New Vertex(Color.Red) With {.mass = 1, .radius = 600, .positionVector = New Vector2(-6000, 4000), .velocity = New Vector2(4000, -1500)})
        bodies.Add(New Vertex(Color.Yellow) With {.mass = 2, .radius = 800, .positionVector = New Vector2(5000, 3000), .velocity = New Vector2(-3000, -2000)})
        bodies.Add(New Vertex(Color.DeepSkyBlue) With {.mass = 1, .radius = 500, .positionVector = New Vector2(0, -5000), .velocity = New Vector2(2000, 4000)})
        bodies.Add(New Ellipse(Color.Orange) With {.mass = 2, .radius = 900, .sideRatio = 0.5, .orientation = New Vector2(1, 1), .positionVector = New Vector2(-4000, -4000), .velocity = New Vector2(-2500, 3000)})
        ' Each normal points into the world.
        bodies.Add(New Beam(New Vector2(-9500, -9000), New Vector2(9500, -9000)) With {.leftHandedNormal = True})
        bodies.Add(New Beam(New Vector2(-9500, 9000), New Vector2(9500, 9000)))
        ' This edge runs from (-9500,-9000) to (-9500,9000), so its direction is (0,18000) and its
        ' normal is (1,0). The bottom beam's normal (0,-1) is flipped by leftHandedNormal to
        ' (0,1).
        bodies.Add(New Edge(New Vector2(-9500, -9000), New Vector2(-9500, 9000)))
        bodies.Add(New Edge(New Vector2(9500, -9000), New Vector2(9500, 9000)) With {.leftHandedNormal = True})

        Do While target.Created
            ' Releasing Space ends this loop, and the constructor goes on to gravityLoop.
            If Not startFrame() Then
                Exit Do
            End If
            bodies(0).drawTrajectory2(deltaTime, 60, 6)
            PhysicalBody.drawLinearCollisionPoint(bodies(0), bodies(1))
            endFrame()
        Loop
    End Sub

    ''' <summary>
    ''' Runs the same bodies under gravity until the window closes. Forces are reset and gravity is
    ''' applied again each frame, so the contacts' reaction forces do not pile up.
    ''' </summary>
    Private Sub gravityLoop()
        Do While target.Created
            PhysicalBody.allForcesReset()
            For Each body In bodies
                If body.modifiable Then
                    ' Gravity acts at the world center of mass, so for an Ellipse the lever is
                    ' zero and it adds no torque.
                    body.applyForce(New Vector2(0, -6000), body.positionVector + body.centerOfMass)
                End If
            Next
            ' The result is ignored, so Space stops nothing here. Forces must be applied before
            ' this call steps the bodies.
            startFrame()
            bodies(0).drawTrajectory(deltaTime, 120, 10)
            PhysicalBody.drawParabolicCollisionPoint(bodies(0), bodies(1))
            endFrame()
        Loop
    End Sub

    ''' <summary>
    ''' Reads the keys and steps and draws the bodies. Returns False once Space is released; the S
    ''' key saves a screenshot.
    ''' </summary>
    Private Function startFrame() As Boolean
        If (Not target.Focused) Then
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
        End If
        keyboardEngine.Poll()
        If keyboardEngine.KeyReleased(DirectInput.Key.S) Then
            graphics.takeScreenshot()
        End If
        ' Space is read before stepping. The frame is still stepped and drawn, and the caller
        ' stops afterwards.
        Dim spaceReleased As Boolean = keyboardEngine.KeyReleased(DirectInput.Key.Space)
        graphics.blankSecondarySurface()
        graphics.drawCoordinateAxes()
        ' Every body is moved before any is drawn, so one frame shows a single instant.
        For Each body In bodies
            body.advancePosition(deltaTime)
        Next
        For Each body In bodies
            body.draw()
        Next
        Return Not spaceReleased
    End Function

    Private Sub endFrame()
        ' The loops block the constructor, so DoEvents here is what lets close and focus events
        ' through.
        graphics.Flip()
        Threading.Thread.Sleep(1)
        Application.DoEvents()
    End Sub

End Class
