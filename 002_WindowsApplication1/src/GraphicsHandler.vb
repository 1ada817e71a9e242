' Owns a windowed DirectDraw device with a primary surface clipped to the target control and an
' off-screen back surface. All drawing goes to the back surface, which Flip copies to the primary
' surface. World coordinates in the xMin..xMax and yMin..yMax range map linearly onto the back
' surface's pixels, with y pointing up. consoleLines tracks the next text row and is reset
' whenever the surface is blanked.
Imports Microsoft.DirectX.DirectDraw

Public Class GraphicsHandler
    Public target As Control
    Public graphicsDevice As Device
    Public graphicsClipper As Clipper
    Public surfacePrimary As Surface
    Public surfaceSecondary As Surface
    Public nativeRectangle As Rectangle
    Public activeSurface As Surface
    Public primaryOrSecondary As Boolean
    Private consoleLines As Integer
    Public xMin As Double
    Public xMax As Double
    Public yMin As Double
    Public yMax As Double

    ''' <summary>
    ''' Sets up a windowed device on the target: the primary surface, clipped to the target, and a
    ''' back surface of the native size. The world spans -10000..10000 on both axes.
    ''' </summary>
    Public Sub New(ByVal target As Control, ByVal nativeRectangle As Rectangle)
        Me.target = target
        Me.nativeRectangle = nativeRectangle
        xMin = -10000
        xMax = 10000
        yMin = -10000
        yMax = 10000

        graphicsDevice = New Device()
        graphicsDevice.SetCooperativeLevel(target, CooperativeLevelFlags.Normal)
        Dim description As New SurfaceDescription()
        description.SurfaceCaps.PrimarySurface = True
        surfacePrimary = New Surface(description, graphicsDevice)
        graphicsClipper = New Clipper(graphicsDevice)
        graphicsClipper.Window = target
        surfacePrimary.Clipper = graphicsClipper

        description = New SurfaceDescription()
        description.SurfaceCaps.OffScreenPlain = True
        description.Width = nativeRectangle.Width
        description.Height = nativeRectangle.Height
        surfaceSecondary = New Surface(description, graphicsDevice)
    End Sub

    Public Sub Flip()
        If Not target.Created Then Exit Sub
        If surfacePrimary Is Nothing Or surfaceSecondary Is Nothing Then
            Return
        End If
        Try
            ' A surface that is still drawing or has been lost throws here. The exception is
            ' swallowed, so that frame is simply not shown.
            surfacePrimary.Flip(surfaceSecondary, FlipFlags.Wait)
        Catch ex As WasStillDrawingException
        Catch ex As SurfaceLostException
        End Try
    End Sub

    ''' <summary>
    ''' Fills from the corner (x1, y1) to the corner (x2, y2).
    ''' </summary>
    Public Sub drawRectangle(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Color)
        ' Coordinates are back-surface pixels, and FromLTRB treats (x2, y2) as the right and
        ' bottom edges.
        surfaceSecondary.ColorFill(Rectangle.FromLTRB(x1, y1, x2, y2), col)
    End Sub

    Public Sub blankSecondarySurface()
        surfaceSecondary.ColorFill(Color.Black)
        consoleLines = 0
    End Sub

    Public Sub drawCircle(ByVal x As Integer, ByVal y As Integer, ByVal r As Integer, ByVal col As Color)
        ' Culls by centre only, so a circle whose centre lies off screen is skipped even if part
        ' of it would show.
        If isOutsideOfScreen(x, y) Then Exit Sub
        surfaceSecondary.ForeColor = col
        surfaceSecondary.DrawCircle(x, y, r)
    End Sub

    Public Sub drawConsoleText(ByVal text As String)
        ' Text lines are stacked 12 pixels apart from the top-left corner.
        surfaceSecondary.DrawText(0, consoleLines * 12, text, False)
        consoleLines = consoleLines + 1
    End Sub

    Public Sub drawPoint(ByVal x As Double, ByVal y As Double)
        drawPoint(x, y, 5)
    End Sub

    Public Sub drawPoint(ByVal x As Double, ByVal y As Double, ByVal r As Integer)
        Dim screenX As Integer = internalXtoExternal(x)
        Dim screenY As Integer = internalYtoExternal(y)
        ' The radius is scaled by the horizontal factor alone. With an 800-pixel width, radius 600
        ' gives 600 * 800 / 20000 = 24 pixels.
        drawCircle(screenX, screenY, CInt(r * nativeRectangle.Width / (xMax - xMin)), Color.White)
    End Sub

    Private Function isOutsideOfScreen(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim outside As Boolean = False
        If x < 0 Or x > nativeRectangle.Width Or y < 0 Or y > nativeRectangle.Height Then outside = True
        Return outside
    End Function

    Private Function internalXtoExternal(ByVal x As Double) As Integer
        ' With an 800-pixel width, x = -6000 maps to 4000 * 800 / 20000 = 160.
        Return CInt((x - xMin) * nativeRectangle.Width / (xMax - xMin))
    End Function

    Private Function internalYtoExternal(ByVal y As Double) As Integer
        ' Measured down from yMax, so larger world y is higher on screen. With a 600-pixel height,
        ' y = 6000 maps to 120.
        Return CInt((yMax - y) * nativeRectangle.Height / (yMax - yMin))
    End Function
End Class
