Partial Public Class Controller
    Private target As Control
    Public graphics As GraphicsHandler
    Private nativeRectangle As Rectangle
    Private keyboardInput As KeyboardEngine

    Public Sub New(ByVal RenderTarget As Control, ByVal NativeSize As Rectangle)
        target = RenderTarget
        nativeRectangle = NativeSize
        ' Whenever the target regains focus, a new GraphicsHandler replaces the old one, built
        ' from the rectangle captured at construction.
        AddHandler target.GotFocus, AddressOf Restore
        graphics = New GraphicsHandler(target, nativeRectangle)
        keyboardInput = New KeyboardEngine(RenderTarget)
        ' Called last so that graphics and keyboard are already assigned when the loop starts.
        ProcessLoop()
    End Sub

    Private Sub Restore(ByVal sender As Object, ByVal e As EventArgs)
        graphics = New GraphicsHandler(target, nativeRectangle)
    End Sub
End Class
