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

    Public Sub drawBitmap(ByVal targetSurface As Surface)
        ' The Wait flag makes the blit wait while the blitter is busy instead of returning
        ' failure.
        targetSurface.DrawFast(drawingPosition.X, drawingPosition.Y, bitmapSurface, bitmapDimensions, DrawFastFlags.Wait)
    End Sub

    ''' <summary>
    ''' Rebuilds the offscreen surface from the source bitmap at the stored size, so it can be drawn
    ''' again after the DirectDraw surface is replaced.
    ''' </summary>
    Public Sub restoreSurface()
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

    Public Sub New(ByVal RenderTarget As Control, ByVal NativeSize As Rectangle)
        nativeRectangle = NativeSize
        target = RenderTarget
        ' Regaining focus rebuilds the drawing surface through Restore.
        AddHandler target.GotFocus, AddressOf Me.Restore
        ' Restore passes the same internal dimensions, so a rebuilt handler keeps this coordinate
        ' mapping.
        graphics = New GraphicsHandler(target, nativeRectangle, New InternalDimensions(-10000, 10000, -10000, 10000))
        keyboardEngine = New KeyboardEngine(RenderTarget)
        PhysicalBody.graphics = graphics
        collisionLoop()
        gravityLoop()
    End Sub

    Private Sub controlLoop()
        Do While (target.Created)
            ' While unfocused, each pass waits a second but still pumps messages, so GotFocus can
            ' fire.
            If (Not target.Focused) Then
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
            End If
            graphics.Flip()
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop
    End Sub

    Sub Restore(ByVal sender As Object, ByVal e As System.EventArgs)
        graphics = New GraphicsHandler(target, nativeRectangle, New InternalDimensions(-10000, 10000, -10000, 10000))
    End Sub

End Class
