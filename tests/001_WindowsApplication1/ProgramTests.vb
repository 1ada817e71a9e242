<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The program as Form1 and its Controller run it.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub TheLoopMovesAndDrawsTheSpheresUntilEscapeClosesTheWindow()
        Dim form As New Form1()
        Dim redAt As New List(Of PointF?)
        ' The red sphere's centre is sampled on ticks 2 and 4, and Escape is pressed on tick 5;
        ' RunWindow's result is kept as closedByEscape.
        Dim closedByEscape As Boolean = RunWindow(form, 400, 12, Sub(tick)
                                                                     If tick = 2 Or tick = 4 Then redAt.Add(Centre(Capture(form), Color.Red))
                                                                     If tick = 5 Then SendKey(form, Keys.Escape, True)
                                                                 End Sub)

        Assert.True(closedByEscape)
        Assert.True(redAt.TrueForAll(Function(p) p.HasValue))
        ' The red sphere starts with velocity (3000, 0), so two different centres show that the
        ' loop moved it between the samples.
        Assert.NotEqual(redAt(0), redAt(1))
    End Sub

    <Fact>
    Public Sub AfterARestoreTheSpheresDrawThroughTheHandlerThatIsFlipped()
        Dim form As New Form1()
        Dim firstHandler As GraphicsHandler = Nothing
        Dim redAfterRestore As PointF? = Nothing
        RunWindow(form, 400, 12, Sub(tick)
                                     If tick = 1 Then
                                         firstHandler = Form1.mainController.graphics
                                         ' OnGotFocus is protected, so it is called through
                                         ' reflection to raise GotFocus as though the window had
                                         ' been restored.
                                         GetType(Control).GetMethod("OnGotFocus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, New Object() {EventArgs.Empty})
                                     End If
                                     If tick = 3 Then
                                         redAfterRestore = Centre(Capture(form), Color.Red)
                                         SendKey(form, Keys.Escape, True)
                                     End If
                                 End Sub)

        ' After the restore, the controller holds a new handler, and PhysicalObject.graphics must
        ' be that same object; otherwise the spheres would draw onto a surface that is never
        ' flipped.
        Assert.NotSame(firstHandler, Form1.mainController.graphics)
        Assert.Same(Form1.mainController.graphics, PhysicalObject.graphics)
        Assert.True(redAfterRestore.HasValue)
    End Sub

End Class
