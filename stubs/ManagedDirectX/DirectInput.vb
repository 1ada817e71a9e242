' Stand-in for Managed DirectX (Microsoft.DirectX.DirectInput): a keyboard device whose state comes
' from the KeyDown and KeyUp events of the window that it is bound to.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Microsoft.DirectX.DirectInput

    <Flags()> Public Enum CooperativeLevelFlags
        Exclusive = 1
        Foreground = 2
    End Enum

    ''' <summary>The keys the programs read, numbered as the window's Keys.</summary>
    Public Enum Key
        Escape = Keys.Escape
        Space = Keys.Space
        S = Keys.S
    End Enum

    Public Class SystemGuid
        ''' <summary>
        ''' Gives a random Guid on each run, whereas DirectInput's keyboard GUID is fixed.
        ''' </summary>
        Public Shared ReadOnly Keyboard As Guid = Guid.NewGuid()
    End Class

    Public Class KeyboardState
        Private ReadOnly keysDown As HashSet(Of Key)

        Friend Sub New(ByVal keysDown As HashSet(Of Key))
            Me.keysDown = New HashSet(Of Key)(keysDown)
        End Sub

        Default Public ReadOnly Property Item(ByVal key As Key) As Boolean
            Get
                Return keysDown.Contains(key)
            End Get
        End Property
    End Class

    Public Class Device
        Implements IDisposable

        Private window As Control
        Private ReadOnly keysDown As New HashSet(Of Key)

        Public Sub New(ByVal deviceGuid As Guid)
        End Sub

        ''' <summary>
        ''' Ignores the flags, which DirectInput enforces; the key state comes only from this
        ''' window's KeyDown and KeyUp events.
        ''' </summary>
        Public Sub SetCooperativeLevel(ByVal window As Control, ByVal flags As CooperativeLevelFlags)
            Me.window = window
            AddHandler window.KeyDown, AddressOf OnKeyDown
            AddHandler window.KeyUp, AddressOf OnKeyUp
        End Sub

        Public Sub Acquire()
        End Sub

        Public Function GetCurrentKeyboardState() As KeyboardState
            Return New KeyboardState(keysDown)
        End Function

        Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            keysDown.Add(CType(e.KeyCode, Key))
        End Sub

        Private Sub OnKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
            keysDown.Remove(CType(e.KeyCode, Key))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If window IsNot Nothing Then
                RemoveHandler window.KeyDown, AddressOf OnKeyDown
                RemoveHandler window.KeyUp, AddressOf OnKeyUp
            End If
        End Sub
    End Class

End Namespace
