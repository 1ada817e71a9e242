' Renders frames with DirectDraw for one window. Drawing calls map world coordinates in
' internalRectangle to pixels of nativeRectangle and paint on the off-screen secondary surface,
' and Flip then moves that surface onto the primary one. A frame is expected to start with
' blankSecondarySurface, which fills black, resets the console line count and paints the
' background bitmap. Line, circle, box, ellipse and text calls follow, and Flip ends the frame.
' The two private mapping functions serve every world-space drawing method, and an overflow in
' either one ends the program.
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX
Imports System.Math

''' <summary>
''' World-space bounds of the view; the mapping functions divide by xMax - xMin and yMax - yMin,
''' putting xMin at the left edge and yMax at the top edge.
''' </summary>
Public Structure InternalDimensions
    Public xMin As Single
    Public xMax As Single
    Public yMin As Single
    Public yMax As Single

    Public Sub New(ByVal xMin As Single, ByVal xMax As Single, _
    ByVal yMin As Single, ByVal yMax As Single)

        Me.xMax = xMax
        Me.xMin = xMin

        Me.yMax = yMax
        Me.yMin = yMin
    End Sub
End Structure


Public Class GraphicsHandler

    Public target As Control
    Public graphicsDevice As Device
    Public graphicsClipper As Clipper
    Public surfacePrimary As Surface
    Public surfaceSecondary As Surface

    ''' <summary>
    ''' Pixel size of the back surface and of the mapping target; the drawing code reads only its
    ''' size.
    ''' </summary>
    Public nativeRectangle As Rectangle
    ''' <summary>
    ''' Console text lines drawn since the last blankSecondarySurface; each line sits 12 pixels
    ''' below the one before.
    ''' </summary>
    Private consoleLines As Integer
    Public internalRectangle As InternalDimensions
    ''' <summary>
    ''' Chooses Flip's path; the constructor sets a Normal cooperative level and does not set this
    ''' field.
    ''' </summary>
    Public fullScreen As Boolean

    Public backgroundSurface As BitmapObject

    ''' <summary>
    ''' Sets up a windowed device on the target: the primary surface, clipped to the target, a back
    ''' surface of the native size, and the background bitmap that each frame starts from.
    ''' </summary>
    Public Sub New(ByVal target As Control, ByVal nativeRectangle As Rectangle, ByVal internalRectangle As InternalDimensions)
        Me.target = target
        Me.nativeRectangle = nativeRectangle
        Me.internalRectangle = internalRectangle

        graphicsDevice = New Device()
        ' The Normal level keeps the device windowed, so Flip takes the Draw path unless
        ' fullScreen is set.
        graphicsDevice.SetCooperativeLevel(target, CooperativeLevelFlags.Normal)
        Dim description As New SurfaceDescription()
        description.SurfaceCaps.PrimarySurface = True
        surfacePrimary = New Surface(description, graphicsDevice)
        graphicsClipper = New Clipper(graphicsDevice)
        ' The primary surface spans the screen, so the clipper keeps blits to it inside the target
        ' window.
        graphicsClipper.Window = target
        surfacePrimary.Clipper = graphicsClipper

        description = New SurfaceDescription()
        description.SurfaceCaps.OffScreenPlain = True
        description.Width = nativeRectangle.Width
        description.Height = nativeRectangle.Height
        ' The back surface is sized to nativeRectangle, so mapped pixel coordinates run from 0 to
        ' its width and height.
        surfaceSecondary = New Surface(description, graphicsDevice)

        backgroundSurface = New BitmapObject(My.Resources.background, graphicsDevice)
    End Sub

    ''' <summary>
    ''' Copies the screen area at the target's client origin, of nativeRectangle's size, into a
    ''' bitmap and saves it under a path relative to the current directory; the primary surface's
    ''' device context is held during the copy and released before saving.
    ''' </summary>
    Public Sub takeScreenshot()
        Dim deviceContext As IntPtr = surfacePrimary.GetDC()
        Dim outputBitmap As New Bitmap(nativeRectangle.Width, nativeRectangle.Height, Imaging.PixelFormat.Format24bppRgb)
        Graphics.FromImage(outputBitmap).CopyFromScreen(target.PointToScreen(Point.Empty), Point.Empty, nativeRectangle.Size)
        surfacePrimary.ReleaseDC(deviceContext)
        outputBitmap.Save("screenshot.bmp")
    End Sub

    Public Sub Flip()

        ' Skips presenting while the window handle does not exist.
        If Me.target.Created = False Then
            Exit Sub
        End If

        If surfacePrimary Is Nothing Or surfaceSecondary Is Nothing Then
            Exit Sub
        End If

        If (Me.fullScreen) Then
            ' Wait blocks until the flip can happen; a surface that is still drawing or lost just
            ' drops this frame.
            Try

                surfacePrimary.Flip(surfaceSecondary, FlipFlags.Wait)

            Catch ex As WasStillDrawingException
            Catch ex As SurfaceLostException
            End Try
        Else

            ' Windowed mode blits the whole back surface into a client-sized screen rectangle
            ' offset from the form's position by fixed margins; exceptions drop the frame as in
            ' full screen.
            Try
                'Note: works well. Any faster-but-not-complete method would tear the screen
                surfacePrimary.Draw(New Rectangle(target.Left + 5, target.Top + 38, target.ClientSize.Width, target.ClientSize.Height), surfaceSecondary, DrawFlags.Wait)
            Catch ex As WasStillDrawingException
            Catch ex As SurfaceLostException
            End Try

        End If
    End Sub
    Public Sub drawRectangle(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Color)
        ' Takes pixels on the back surface, not world units; FromLTRB takes right and bottom, not
        ' width and height.
        Me.surfaceSecondary.ColorFill(Rectangle.FromLTRB(x1, y1, x2, y2), col)
    End Sub
    Public Sub blankSecondarySurface()

        'Erase the screen(on the secondary surface) with black
        Me.surfaceSecondary.ColorFill(Color.Black)
        ' Reset so the next drawConsoleText starts at the top again.
        Me.consoleLines = 0

        'Draw the background
        Me.backgroundSurface.drawBitmap(Me.surfaceSecondary, 0, 0)

    End Sub
    ''' <summary>
    ''' Draws from position to position + vector, both in world units.
    ''' </summary>
    Public Sub drawVector(ByVal position As Vector2, ByVal vector As Vector2, ByVal color As Color)
        Dim p1 As Vector2 = Vector2.Add(position, vector)
        drawLine(position, p1, color)

    End Sub
    Public Sub drawLine(ByVal p1 As Vector2, ByVal p2 As Vector2, ByVal color As Color)

        ' The vectors arrive by value, so mapping them in place leaves the caller's copies
        ' unchanged.
        p1.X = internalXtoExternal(p1.X)
        p1.Y = internalYtoExternal(p1.Y)

        p2.X = internalXtoExternal(p2.X)
        p2.Y = internalYtoExternal(p2.Y)

        surfaceSecondary.ForeColor = color
        surfaceSecondary.DrawLine(CInt(p1.X), CInt(p1.Y), CInt(p2.X), CInt(p2.Y))
    End Sub
    Public Sub drawCoordinateAxes()
        'Draw the coordinate axes - color, coral.
        'x axis
        If (Me.internalRectangle.yMax > 0 And Me.internalRectangle.yMin < 0) Then
            ' Drawn only when y = 0 lies strictly inside the view, so a bound of exactly zero
            ' draws no axis.
            drawLine(New Vector2(Me.internalRectangle.xMin, 0), New Vector2(Me.internalRectangle.xMax, 0), Color.Coral)
        End If
        'y axis
        If (Me.internalRectangle.xMax > 0 And Me.internalRectangle.xMin < 0) Then
            drawLine(New Vector2(0, Me.internalRectangle.yMin), New Vector2(0, internalRectangle.yMax), Color.Coral)
        End If
        'origin
        If (Me.internalRectangle.yMax > 0 And Me.internalRectangle.yMin < 0 And _
        Me.internalRectangle.xMax > 0 And Me.internalRectangle.xMin < 0) Then
            ' Radius 100 is in world units, so its pixel size changes with the view bounds.
            drawCircle(0, 0, 100, Color.Coral)
        End If
    End Sub
    Public Sub drawCircle(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal col As Color)

        Dim ext_x As Integer = internalXtoExternal(x)
        Dim ext_y As Integer = internalYtoExternal(y)

        ' The whole circle is skipped when its center falls outside the back surface, even if part
        ' of it would show.
        If ext_x < 0 Or ext_x > Me.nativeRectangle.Width Or ext_y < 0 Or ext_y > Me.nativeRectangle.Height Then
            Exit Sub
        End If

        ' The world radius is scaled separately per axis, so unequal aspect ratios give an
        ' ellipse; r = 5 on an 800-pixel width spanning 20 units gives rW = 5*800/20 = 200.
        Dim rW As Single = r * nativeRectangle.Width / (internalRectangle.xMax - internalRectangle.xMin)
        Dim rH As Single = r * nativeRectangle.Height / (internalRectangle.yMax - internalRectangle.yMin)

        surfaceSecondary.FillColor = col
        surfaceSecondary.ForeColor = col
        ' DrawEllipse takes the bounding box as left, top, right, bottom.
        surfaceSecondary.DrawEllipse(CInt(ext_x - rW), CInt(ext_y - rH), CInt(ext_x + rW), CInt(ext_y + rH))

    End Sub
    Public Sub drawEllipse(ByVal radius As Single, ByVal sideRatio As Single, ByVal orientation As Vector2, ByVal position As Vector2, ByVal color As Color)

        ' Atan of the slope only yields -pi/2 to pi/2, so an orientation and its opposite give the
        ' same tilt.
        Dim alpha As Single = System.Math.Atan(orientation.Y / orientation.X)
        Static a As Single
        Dim a1 As Single = radius
        Dim b As Single = a1 * sideRatio
        Static x0 As Single
        Static y0 As Single

        Dim cosAlpha As Single = System.Math.Cos(alpha)
        Dim sinAlpha As Single = System.Math.Sin(alpha)

        ' Steps the parameter angle by pi/50 and marks each point with a small filled circle,
        ' giving a dotted outline with semi-axes radius and radius*sideRatio, rotated by alpha
        ' about position.
        For a = 0 To 2 * System.Math.PI Step System.Math.PI / 50

            Static cosA As Single
            Static sinA As Single
            cosA = System.Math.Cos(a)
            sinA = System.Math.Sin(a)

            ' Rotates the point (a1 cosA, b sinA) by alpha.
            x0 = a1 * cosA * cosAlpha - b * sinA * sinAlpha
            y0 = b * sinA * cosAlpha + a1 * cosA * sinAlpha

            x0 = x0 + position.X
            y0 = y0 + position.Y

            ' The dot radius 10 is in world units and is mapped per axis by drawCircle.
            drawCircle(x0, y0, 10, color)
        Next
    End Sub
    ''' <summary>
    ''' The outline of the box with world corners (x1, y1) and (x2, y2).
    ''' </summary>
    Public Sub drawBox(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal color As Color)
        drawLine(New Vector2(x1, y1), New Vector2(x2, y1), color)
        drawLine(New Vector2(x2, y1), New Vector2(x2, y2), color)
        drawLine(New Vector2(x2, y2), New Vector2(x1, y2), color)
        drawLine(New Vector2(x1, y2), New Vector2(x1, y1), color)
    End Sub
    Public Sub drawConsoleText(ByVal text As String)
        surfaceSecondary.ForeColor = Color.LightCyan
        ' Drawn at pixel x 0, one 12-pixel row per call since the last blank, with no world
        ' mapping.
        surfaceSecondary.DrawText(0, Me.consoleLines * 12, text, False)
        Me.consoleLines += 1
    End Sub
    Public Sub drawPoint(ByVal x As Single, ByVal y As Single)
        ' The default dot is white with a radius of 5 world units.
        Call drawPoint(x, y, 5)
    End Sub
    Public Sub drawPoint(ByVal x As Single, ByVal y As Single, ByVal r As Integer)
        drawCircle(x, y, r, Color.White)
    End Sub
    Private Function internalXtoExternal(ByVal x As Single) As Integer
        Try
            ' Linear map from [xMin, xMax] to [0, width]; with xMin = -10, xMax = 10 and width
            ' 800, x = 0 gives 10*800/20 = 400.
            Return CInt((x - internalRectangle.xMin) * nativeRectangle.Width / (internalRectangle.xMax - internalRectangle.xMin))
        Catch ex As OverflowException
            ' CInt overflows when a coordinate maps outside the Integer range; the error is traced
            ' and End stops the whole program.
            Trace.TraceError("E1 at " + Date.Now)
            Trace.TraceError("Terminated")
            End
        End Try
    End Function
    Private Function internalYtoExternal(ByVal y As Single) As Integer
        Try
            ' Y is flipped so yMax maps to row 0; with yMax = 10, yMin = -10 and height 600, y = 5
            ' gives 5*600/20 = 150.
            Return CInt((internalRectangle.yMax - y) * nativeRectangle.Height / (internalRectangle.yMax - internalRectangle.yMin))
        Catch ex As OverflowException
            Trace.TraceError("E2 at " + Date.Now)
            Trace.TraceError("Terminated")
            End
        End Try
    End Function
    Private Sub showMessage(ByVal message As String)

    End Sub
End Class
