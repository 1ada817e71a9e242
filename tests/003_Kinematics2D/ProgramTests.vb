<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The program as MainForm and its Controller run it.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' The colour the frame is cleared to; the tests count its pixels in captures and in the
    ''' screenshot.
    ''' </summary>
    Private ReadOnly background As Color = Color.FromArgb(32, 32, 32)

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with an empty shared
        ' registry; parallel runs are off because this registry, MainForm.mainController and the
        ' Trace listeners are shared.
        PhysicalBody.globalObjectsRegistry.Clear()
    End Sub

    Private Shared Function Vertices() As List(Of Vertex)
        ' Only real vertices are counted; phantom bodies are left out.
        Return PhysicalBody.globalObjectsRegistry.FindAll(Function(b) TypeOf b Is Vertex And Not b.isPhantom).ConvertAll(Function(b) CType(b, Vertex))
    End Function

    Private Shared Function Count(ByVal shot As Bitmap, ByVal color As Color) As Integer
        Dim found As Integer = 0
        For y As Integer = 0 To shot.Height - 1
            For x As Integer = 0 To shot.Width - 1
                If shot.GetPixel(x, y).ToArgb() = color.ToArgb() Then found += 1
            Next
        Next
        Return found
    End Function

    <Fact>
    Public Sub StartsWithItsIconAndTitleAndDrawsTheBackgroundEachFrame()
        Dim form As New MainForm()
        Dim backgroundPixels As New List(Of Integer)
        RunWindow(form, 500, 4, Sub(tick) backgroundPixels.Add(Count(Capture(form), background)))

        Assert.StartsWith("Kinematics 2D, VB.NET 2005 Production, v. ", form.Text)
        Assert.Equal(16, form.Icon.Width)
        ' The first tick's sample is left out; each later frame must show more than 10000
        ' background pixels.
        Assert.True(backgroundPixels.Skip(1).All(Function(pixels) pixels > 10000))
    End Sub

    <Fact>
    Public Sub TheCollisionSceneMovesTheBodiesAndTheyBounceInsideTheEdges()
        Dim form As New MainForm()
        Dim startVelocities As List(Of Vector2) = Nothing
        Dim bounced As New HashSet(Of Vertex)
        Dim inside As Boolean = True
        RunWindow(form, 500, 40, Sub(tick)
                                     ' The velocities are taken once, on the first tick, and
                                     ' compared by index on each later tick, so this relies on the
                                     ' registry keeping its order.
                                     If startVelocities Is Nothing Then startVelocities = Vertices().ConvertAll(Function(b) b.velocity)
                                     Dim bodies As List(Of Vertex) = Vertices()
                                     For i As Integer = 0 To bodies.Count - 1
                                         If Not bodies(i).velocity.Equals(startVelocities(i)) Then bounced.Add(bodies(i))
                                         ' Every body has to stay inside |x| < 9500 and |y| < 9000
                                         ' on every tick.
                                         inside = inside And Math.Abs(bodies(i).positionVector.X) < 9500 And Math.Abs(bodies(i).positionVector.Y) < 9000
                                     Next
                                     ' The window closes as soon as four distinct bodies have
                                     ' changed velocity; otherwise it runs for up to 40 ticks.
                                     If bounced.Count = 4 Then form.Close()
                                 End Sub)

        Assert.Equal(4, bounced.Count)
        Assert.True(inside)
    End Sub

    <Fact>
    Public Sub ReleasingSpaceStartsGravityAndTheBodiesComeToRestOnTheFloor()
        Dim form As New MainForm()
        Dim resting As Boolean = False
        RunWindow(form, 500, 100, Sub(tick)
                                      ' Space is pressed on tick 2 and released on tick 3.
                                      If tick = 2 Then SendKey(form, Keys.Space, True)
                                      If tick = 3 Then SendKey(form, Keys.Space, False)
                                      ' Resting means each body's bottom, y - radius, is below
                                      ' -8980 and its vertical speed is under 100.
                                      resting = Vertices().TrueForAll(Function(b) b.positionVector.Y - b.radius < -8980 And Math.Abs(b.velocity.Y) < 100)
                                      If resting Then form.Close()
                                  End Sub)

        Assert.True(resting)
    End Sub

    <Fact>
    Public Sub TheSKeySavesAScreenshotOfTheFrameThatTheWindowShows()
        ' The old file is deleted first, so the bitmap opened below can only come from this run.
        IO.File.Delete("screenshot.bmp")
        Dim form As New MainForm()
        RunWindow(form, 500, 4, Sub(tick)
                                    If tick = 2 Then SendKey(form, Keys.S, True)
                                    If tick = 3 Then SendKey(form, Keys.S, False)
                                End Sub)

        Using shot As New Bitmap("screenshot.bmp")
            Assert.True(Count(shot, background) > 10000)
            ' Besides background, the shot must hold more than 100 Coral pixels, so it is a drawn
            ' frame rather than a blank one.
            Assert.True(Count(shot, Color.Coral) > 100)
        End Using
    End Sub

    <Fact>
    Public Sub AfterARestoreTheBodiesDrawThroughTheHandlerThatIsFlipped()
        Dim form As New MainForm()
        Dim firstHandler As GraphicsHandler = Nothing
        RunWindow(form, 500, 3, Sub(tick)
                                    If tick = 1 Then
                                        firstHandler = MainForm.mainController.graphics
                                        GetType(Control).GetMethod("OnGotFocus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, New Object() {EventArgs.Empty})
                                    End If
                                End Sub)

        Assert.NotSame(firstHandler, MainForm.mainController.graphics)
        ' After the restore, the bodies must draw through the controller's new handler.
        Assert.Same(MainForm.mainController.graphics, PhysicalBody.graphics)
    End Sub

    <Fact>
    Public Sub WhileDebuggingTheReportFileHoldsALineForEachBodyBuilt()
        ' Going back one second lets a report written in the same second as the start still match
        ' the >= test; Single requires exactly one such report.
        Dim started As Date = Date.Now.AddSeconds(-1)
        Dim report As String = Nothing
        Dim lengthWhileOpen As Long
        MainForm.isDebugging = True
        Try
            RunWindow(New MainForm(), 500, 2, Sub(tick)
                                              End Sub)
            report = IO.Directory.GetFiles(".", "Runtime report *.txt").Single(Function(f) IO.File.GetLastWriteTime(f) >= started)
            ' The length is read while the listener is still open; the equal length after closing
            ' shows that nothing was left unwritten.
            lengthWhileOpen = New IO.FileInfo(report).Length
        Finally
            MainForm.isDebugging = False
            ' The Finally block resets debugging and closes the file listeners even when the run
            ' fails, so later tests write no report.
            For Each listener In Trace.Listeners.OfType(Of TextWriterTraceListener)().ToList()
                Trace.Listeners.Remove(listener)
                listener.Close()
            Next
        End Try

        Dim lines As String() = IO.File.ReadAllLines(report)
        Assert.Equal(New IO.FileInfo(report).Length, lengthWhileOpen)
        IO.File.Delete(report)
        ' There must be at least as many lines containing "M1" as there are bodies in the registry
        ' after the run.
        Assert.True(lines.Count(Function(line) line.Contains("M1")) >= PhysicalBody.globalObjectsRegistry.Count)
    End Sub

End Class
