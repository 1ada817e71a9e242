' Creates the Controller once the form is shown, using the form as render target and a rectangle
' of its position and client size. The controller builds the graphics and keyboard handlers and
' publishes the graphics handler through the shared PhysicalObject.graphics field. It rebuilds the
' graphics each time the target regains focus.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Public Class Form1
    Public Shared mainController As Controller

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    ''' <summary>
    ''' Shown fires after the form is first displayed, so the window that the DirectDraw device
    ''' binds to already exists.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        mainController = New Controller(Me, New Rectangle(Me.Left, Me.Top, Me.ClientSize.Width, Me.ClientSize.Height))
    End Sub

End Class

Partial Public Class Controller
    Public target As Control
    Public graphics As GraphicsHandler
    Private nativeRectangle As Rectangle
    Dim keyboardHandler As KeyboardEngine
    Sub New(ByVal RenderTarget As Control, ByVal NativeSize As Rectangle)
        target = RenderTarget
        nativeRectangle = NativeSize
        AddHandler Me.target.GotFocus, New EventHandler(AddressOf Me.Restore)
        graphics = New GraphicsHandler(target, nativeRectangle)
        keyboardHandler = New KeyboardEngine(RenderTarget)
        ' Every physical object draws through this shared field, so it is set before collisionLoop
        ' runs.
        PhysicalObject.graphics = Me.graphics
        ' Called last, after all handlers exist. The constructor, and so the Shown handler, does
        ' not return until collisionLoop returns.
        collisionLoop()
    End Sub

    ''' <summary>
    ''' Disposes the old device, builds a fresh handler and republishes it, so later drawing goes to
    ''' the new surfaces rather than the disposed ones.
    ''' </summary>
    Private Sub Restore(ByVal sender As Object, ByVal e As EventArgs)
        graphics.graphicsDevice.Dispose()
        graphics = New GraphicsHandler(Me.target, Me.nativeRectangle)
        PhysicalObject.graphics = Me.graphics
    End Sub
End Class
