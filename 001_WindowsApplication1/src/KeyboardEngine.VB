Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Public Class KeyboardEngine

    Const COOPLEVELKB As CooperativeLevelFlags = CooperativeLevelFlags.Exclusive Or CooperativeLevelFlags.Foreground
    Dim Dev As Device = Nothing
    Dim KeyboardAquired As Boolean = False
    Dim KeyBoardState As KeyboardState = Nothing
    Dim keysReleased As New ArrayList()

    Public Sub New(ByVal ContainerWindow As System.Windows.Forms.Control)
        Try


            Dev = New Device(SystemGuid.Keyboard)

            Dev.SetCooperativeLevel(ContainerWindow, COOPLEVELKB)
            Dev.Acquire()
            KeyboardAquired = True
        Catch Ex As DirectXException

            Console.Write("Could not acquire keyboard:")
            Console.Write(Ex.Message)
            If Not (Dev Is Nothing) Then
                Dev.Dispose()
            End If
            Dev = Nothing
            KeyboardAquired = False
        End Try
    End Sub
    Public Function Poll() As Boolean

        Try
            If Not KeyboardAquired Then
                Dev.Acquire()
                KeyboardAquired = True
            End If
            'Set keyboardstate
            KeyBoardState = Dev.GetCurrentKeyboardState()
            Return True
        Catch
            KeyboardAquired = False
            Return False

        End Try
    End Function

    Public Function KeyPress(ByVal Key As Key) As Boolean
        If Not KeyBoardState Is Nothing Then
            If KeyBoardState(Key) = True Then

                Return True
            End If
        End If
        Return False
    End Function
    Public Function KeyReleased(ByVal Key As Key) As Boolean
        If Not KeyBoardState Is Nothing Then
            If KeyBoardState(Key) = False Then
                If Me.keysReleased.Contains(Key) Then
                    Me.keysReleased.Remove(Key)
                    Return True
                End If
            Else
                If Not Me.keysReleased.Contains(Key) Then
                    Me.keysReleased.Add(Key)
                End If
                Return False
            End If
        End If
    End Function
End Class
