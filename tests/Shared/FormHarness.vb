Imports System.Reflection

''' <summary>
''' Runs a program's window as My.Application would: its Shown handler builds the Controller, whose
''' frame loop pumps the window's messages, so the test acts and looks from a timer inside that loop.
''' </summary>
Public Module FormHarness

    ''' <summary>
    ''' Shows the form and returns once its loop has ended, or closes it after the given number of
    ''' ticks. Each tick calls tick with its number, starting at 1. Returns False when the form had
    ''' to be closed after the last tick.
    ''' </summary>
    Public Function RunWindow(ByVal form As Form, ByVal interval As Integer, ByVal lastTick As Integer, ByVal tick As Action(Of Integer)) As Boolean
        Dim count As Integer = 0
        Using timer As New Timer() With {.Interval = interval}
            AddHandler timer.Tick, Sub()
                                       count += 1
                                       If count > lastTick Then
                                           form.Close()
                                       Else
                                           tick(count)
                                       End If
                                   End Sub
            timer.Start()
            form.Show()
            Do While form.Created
                Application.DoEvents()
            Loop
        End Using
        Return count <= lastTick
    End Function

    ''' <summary>Raises the key event that a key press or release in the window raises.</summary>
    Public Sub SendKey(ByVal form As Form, ByVal key As Keys, ByVal down As Boolean)
        Dim handler As String = If(down, "OnKeyDown", "OnKeyUp")
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {New KeyEventArgs(key)})
    End Sub

    ''' <summary>What the window's client area shows on the screen.</summary>
    Public Function Capture(ByVal form As Form) As Bitmap
        Dim shot As New Bitmap(form.ClientSize.Width, form.ClientSize.Height)
        Using canvas As Graphics = Graphics.FromImage(shot)
            canvas.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, form.ClientSize)
        End Using
        Return shot
    End Function

    ''' <summary>The bitmap that the stand-in's offscreen surface draws into.</summary>
    Public Function Canvas(ByVal surface As DirectDraw.Surface) As Bitmap
        Return CType(GetType(DirectDraw.Surface).GetField("canvas", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(surface), Bitmap)
    End Function

    ''' <summary>The mean position of the pixels of one colour, or Nothing where there are none.</summary>
    Public Function Centre(ByVal shot As Bitmap, ByVal color As Color) As PointF?
        Dim sumX, sumY, count As Double
        For y As Integer = 0 To shot.Height - 1
            For x As Integer = 0 To shot.Width - 1
                If shot.GetPixel(x, y).ToArgb() = color.ToArgb() Then
                    sumX += x
                    sumY += y
                    count += 1
                End If
            Next
        Next
        If count = 0 Then Return Nothing
        Return New PointF(CSng(sumX / count), CSng(sumY / count))
    End Function

End Module
