' Stand-in for Managed DirectX (Microsoft.DirectX.DirectDraw). A surface is a System.Drawing bitmap
' that the draw calls really draw into; the primary surface is the client area of its clipper's
' window, drawn with GDI+, so what is flipped or drawn onto it shows in that window.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.DirectX.DirectDraw

    Public Enum CooperativeLevelFlags
        Normal = 0
    End Enum

    Public Enum FlipFlags
        Wait = 1
    End Enum

    Public Enum DrawFlags
        Wait = 1
    End Enum

    Public Enum DrawFastFlags
        Wait = 1
    End Enum

    Public Class WasStillDrawingException
        Inherits DirectXException
    End Class

    Public Class SurfaceLostException
        Inherits DirectXException
    End Class

    ''' <summary>A windowed device: drawing goes through the surfaces, so the level needs no setting up and disposing frees nothing.</summary>
    Public Class Device
        Implements IDisposable

        Public Sub SetCooperativeLevel(ByVal window As Control, ByVal flags As CooperativeLevelFlags)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Clipper
        Public Window As Control

        Public Sub New(ByVal device As Device)
        End Sub
    End Class

    Public Class SurfaceCaps
        Public PrimarySurface As Boolean
        Public OffScreenPlain As Boolean
    End Class

    Public Class SurfaceDescription
        Public SurfaceCaps As New SurfaceCaps()
        Public Width As Integer
        Public Height As Integer
    End Class

    Public Class Surface
        Implements IDisposable

        Public Clipper As Clipper
        Public ForeColor As Color = Color.Black
        ''' <summary>Fills circles and ellipses; while unset they stay hollow.</summary>
        Public FillColor As Color = Color.Empty
        Private canvas As Bitmap
        Private canvasGraphics As Graphics
        Private contextGraphics As Graphics

        Public Sub New(ByVal description As SurfaceDescription, ByVal device As Device)
            If Not description.SurfaceCaps.PrimarySurface Then
                canvas = New Bitmap(description.Width, description.Height)
                canvasGraphics = Graphics.FromImage(canvas)
            End If
        End Sub

        Public Sub New(ByVal source As Bitmap, ByVal description As SurfaceDescription, ByVal device As Device)
            Me.New(description, device)
            canvasGraphics.DrawImage(source, 0, 0, description.Width, description.Height)
        End Sub

        ''' <summary>Runs a drawing call on the bitmap, or on the clipper's window for the primary surface.</summary>
        Private Sub Paint(ByVal drawing As Action(Of Graphics))
            If canvas IsNot Nothing Then
                drawing(canvasGraphics)
            ElseIf Clipper IsNot Nothing AndAlso Clipper.Window IsNot Nothing AndAlso Clipper.Window.IsHandleCreated Then
                Using windowGraphics As Graphics = Clipper.Window.CreateGraphics()
                    drawing(windowGraphics)
                End Using
            End If
        End Sub

        Public Sub ColorFill(ByVal color As Color)
            Paint(Sub(g) g.Clear(color))
        End Sub

        Public Sub ColorFill(ByVal area As Rectangle, ByVal color As Color)
            Paint(Sub(g)
                      Using brush As New SolidBrush(color)
                          g.FillRectangle(brush, area)
                      End Using
                  End Sub)
        End Sub

        Public Sub DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            Paint(Sub(g)
                      Using pen As New Pen(ForeColor)
                          g.DrawLine(pen, x1, y1, x2, y2)
                      End Using
                  End Sub)
        End Sub

        Public Sub DrawCircle(ByVal x As Integer, ByVal y As Integer, ByVal radius As Integer)
            DrawEllipse(x - radius, y - radius, x + radius, y + radius)
        End Sub

        ''' <summary>The ellipse inside the box from (left, top) to (right, bottom), both corners included.</summary>
        Public Sub DrawEllipse(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
            Paint(Sub(g)
                      Using brush As New SolidBrush(FillColor), pen As New Pen(ForeColor)
                          g.FillEllipse(brush, left, top, right - left + 1, bottom - top + 1)
                          g.DrawEllipse(pen, left, top, right - left, bottom - top)
                      End Using
                  End Sub)
        End Sub

        ''' <summary>Writes text in ForeColor with its top left corner at (x, y); the flag is not used here.</summary>
        Public Sub DrawText(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal flag As Boolean)
            Paint(Sub(g)
                      Using brush As New SolidBrush(ForeColor)
                          g.DrawString(text, Control.DefaultFont, brush, x, y)
                      End Using
                  End Sub)
        End Sub

        ''' <summary>Copies the source rectangle of another surface to (x, y) unscaled.</summary>
        Public Sub DrawFast(ByVal x As Integer, ByVal y As Integer, ByVal source As Surface, ByVal sourceRectangle As Rectangle, ByVal flags As DrawFastFlags)
            Paint(Sub(g) g.DrawImage(source.canvas, x, y, sourceRectangle, GraphicsUnit.Pixel))
        End Sub

        ''' <summary>Stretches another surface onto the destination; the primary surface takes it in screen coordinates.</summary>
        Public Sub Draw(ByVal destination As Rectangle, ByVal source As Surface, ByVal flags As DrawFlags)
            If canvas Is Nothing AndAlso Clipper IsNot Nothing AndAlso Clipper.Window IsNot Nothing Then
                destination = Clipper.Window.RectangleToClient(destination)
            End If
            Paint(Sub(g) g.DrawImage(source.canvas, destination))
        End Sub

        ''' <summary>Shows the given surface at the top left corner.</summary>
        Public Sub Flip(ByVal source As Surface, ByVal flags As FlipFlags)
            Paint(Sub(g) g.DrawImageUnscaled(source.canvas, 0, 0))
        End Sub

        ''' <summary>A GDI+ device context on the clipper's window; only the primary surface is asked for one.</summary>
        Public Function GetDC() As IntPtr
            contextGraphics = Clipper.Window.CreateGraphics()
            Return contextGraphics.GetHdc()
        End Function

        Public Sub ReleaseDC(ByVal deviceContext As IntPtr)
            contextGraphics.ReleaseHdc(deviceContext)
            contextGraphics.Dispose()
        End Sub

        ''' <summary>Frees the bitmap of an offscreen surface.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If canvas IsNot Nothing Then
                canvasGraphics.Dispose()
                canvas.Dispose()
            End If
        End Sub
    End Class

End Namespace
