' Draws the simulation into a back surface in world coordinates and presents it through a windowed
' primary surface clipped to the target control. Each frame, callers blank the back surface, draw
' lines, circles, points and console text onto it, then call Flip. Every shape helper maps world
' coordinates from the xMin..xMax by yMin..yMax window to pixels, with y flipped so that larger
' world y appears higher on screen. consoleLines counts the text rows written since the last
' blank.
Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing
Imports System.Windows.Forms

Public Class GraphicsHandler

    Public target As Control
    Public graphicsDevice As Device
    Public graphicsClipper As Clipper
    Public surfacePrimary As Surface
    Public surfaceSecondary As Surface
    Public nativeRectangle As Rectangle
    Public activeSurface As Surface
    Public primaryOrSecondary As Boolean
    ''' <summary>
    ''' Row index for the next console line; it is reset by blankSecondarySurface.
    ''' </summary>
    Dim consoleLines As Integer


    Public xMin As Single
    Public xMax As Single
    Public yMin As Single
    Public yMax As Single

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

    ''' <summary>
    ''' Returns without drawing when the window is gone or either surface is missing.
    ''' </summary>
    Public Sub Flip()

        If Not Me.target.Created Then
            Exit Sub
        End If

        If Me.surfacePrimary Is Nothing Or Me.surfaceSecondary Is Nothing Then
            Exit Sub
        End If

        ' Swallows the still-drawing and lost-surface errors, so that frame is simply not shown
        ' instead of the loop failing.
        Try
            Me.surfacePrimary.Flip(Me.surfaceSecondary, FlipFlags.Wait)
        Catch DDWS As Microsoft.DirectX.DirectDraw.WasStillDrawingException
        Catch DDSL As Microsoft.DirectX.DirectDraw.SurfaceLostException
        End Try
    End Sub

    Public Sub drawRectangle(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Color)
        ' Fills from the corner (x1, y1) to the corner (x2, y2).
        Me.surfaceSecondary.ColorFill(Rectangle.FromLTRB(x1, y1, x2, y2), col)
    End Sub

    Public Sub blankSecondarySurface()
        Me.surfaceSecondary.ColorFill(Color.Black)
        consoleLines = 0
    End Sub

    Public Sub drawVector(ByVal position As Vector2, ByVal vector As Vector2, ByVal color As Color)
        Dim p2 As Vector2 = Vector2.Add(position, vector)


        drawLine(position, p2, color)
    End Sub

    Public Sub drawLine(ByVal p1 As Vector2, ByVal p2 As Vector2, ByVal color As Color)
        p1.X = internalXtoExternal(p1.X)
        p1.Y = internalYtoExternal(p1.Y)
        p2.X = internalXtoExternal(p2.X)
        p2.Y = internalYtoExternal(p2.Y)

        Me.surfaceSecondary.ForeColor = color

        Me.surfaceSecondary.DrawLine(CInt(p1.X), CInt(p1.Y), CInt(p2.X), CInt(p2.Y))
    End Sub

    Public Sub drawCoordinateAxes()
        ' Each axis is drawn only when zero lies strictly inside the visible range on the other
        ' axis.
        If yMax > 0 And yMin < 0 Then
            drawLine(New Vector2(Me.xMin, 0), New Vector2(Me.xMax, 0), Color.Coral)
        End If
        If xMax > 0 And xMin < 0 Then
            drawLine(New Vector2(0, Me.yMin), New Vector2(0, Me.yMax), Color.Coral)
        End If
    End Sub

    ''' <summary>
    ''' Skips the whole circle when its centre maps outside the native rectangle. The radius is
    ''' scaled by the horizontal world-to-pixel ratio, e.g. width 800 over a world span of 20000
    ''' turns r = 500 into 20 px.
    ''' </summary>
    Public Sub drawCircle(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal col As Color)
        Dim intX As Integer
        Dim intY As Integer

        intX = internalXtoExternal(x)
        intY = internalYtoExternal(y)

        If intX < 0 Or intX > nativeRectangle.Width Or intY < 0 Or intY > nativeRectangle.Height Then
            Exit Sub
        Else
            r *= nativeRectangle.Width / (xMax - xMin)
        End If

        Me.surfaceSecondary.FillColor = col
        Me.surfaceSecondary.ForeColor = col
        Me.surfaceSecondary.DrawCircle(intX, intY, CInt(r))
    End Sub

    Public Sub drawConsoleText(ByVal text As String)
        Me.surfaceSecondary.ForeColor = Color.LightGreen
        Me.surfaceSecondary.DrawText(0, Me.consoleLines * 12, text, False)
        Me.consoleLines += 1
    End Sub

    Public Sub drawPoint(ByVal x As Single, ByVal y As Single)
        drawPoint(x, y, 5)
    End Sub

    ''' <summary>
    ''' r is in world units and is scaled like any circle radius before drawing.
    ''' </summary>
    Public Sub drawPoint(ByVal x As Single, ByVal y As Single, ByVal r As Integer)
        drawCircle(x, y, r, Color.White)
    End Sub

    ''' <summary>
    ''' Maps xMin to pixel 0 and xMax to the width, e.g. x = 0 with width 800 and span -10000..10000
    ''' gives (0 + 10000) * 800 / 20000 = 400.
    ''' </summary>
    Private Function internalXtoExternal(ByVal x As Single) As Integer
        Return CInt((x - xMin) * nativeRectangle.Width / (xMax - xMin))
    End Function

    ''' <summary>
    ''' Inverted: yMax maps to pixel 0 at the top and yMin maps to the full height.
    ''' </summary>
    Private Function internalYtoExternal(ByVal y As Single) As Integer
        Return CInt((yMax - y) * nativeRectangle.Height / (yMax - yMin))
    End Function

End Class
