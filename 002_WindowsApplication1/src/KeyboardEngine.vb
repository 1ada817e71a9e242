' Reads the keyboard through DirectInput in exclusive foreground mode. Poll takes a snapshot of
' key states, re-acquiring the device first if it was lost, and KeyPress reads only that snapshot.
Imports Microsoft.DirectX.DirectInput

Public Class KeyboardEngine
    Private Const COOPLEVELKB As CooperativeLevelFlags = CooperativeLevelFlags.Exclusive Or CooperativeLevelFlags.Foreground

    Private Dev As Device = Nothing
    Private KeyboardAquired As Boolean = False
    Private currentKeyboardState As KeyboardState = Nothing

    Public Sub New(ByVal ContainerWindow As Control)
        Try
            Dev = New Device(SystemGuid.Keyboard)
            Dev.SetCooperativeLevel(ContainerWindow, COOPLEVELKB)
            Dev.Acquire()
            KeyboardAquired = True
        Catch ex As Microsoft.DirectX.DirectXException
            Console.Write("Could not acquire keyboard:")
            Console.Write(ex.Message)
            If Dev IsNot Nothing Then Dev.Dispose()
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
            currentKeyboardState = Dev.GetCurrentKeyboardState()
            Return True
        Catch ex As Exception
            KeyboardAquired = False
            Return False
        End Try
    End Function

    Public Function KeyPress(ByVal Key As Key) As Boolean
        ' True while the key is held in the last snapshot, not just on the press itself; false
        ' before any successful Poll.
        If currentKeyboardState IsNot Nothing AndAlso currentKeyboardState(Key) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
