<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The program as Form1 and its Controller run it.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub TheLoopMovesAndDrawsTheSpheresUntilEscapeClosesTheWindow()
        Dim form As New Form1()
        Dim spheresAt As New List(Of PointF?)
        Dim closedByEscape As Boolean = RunWindow(form, 400, 12, Sub(tick)
                                                                     ' This program's spheres are found by white pixels,
                                                                     ' unlike 001, which tracks red.
                                                                     If tick = 2 Or tick = 4 Then spheresAt.Add(Centre(Capture(form), Color.White))
                                                                     If tick = 5 Then SendKey(form, Keys.Escape, True)
                                                                 End Sub)

        Assert.True(closedByEscape)
        Assert.True(spheresAt.TrueForAll(Function(p) p.HasValue))
        Assert.NotEqual(spheresAt(0), spheresAt(1))
    End Sub

End Class
