' Wraps a DirectInput keyboard for polling. The constructor acquires it exclusively while the
' window is in the foreground, Poll stores a snapshot of the key state, and KeyPress and
' KeyReleased answer from that snapshot. KeyReleased keeps a list of keys it has seen held, so it
' can report each release once. Poll has to run before the queries for them to see fresh state.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput

Public Class KeyboardEngine
    Private Const COOPLEVELKB As CooperativeLevelFlags = CooperativeLevelFlags.Exclusive Or CooperativeLevelFlags.Foreground
    Private Dev As Device = Nothing
    Private KeyboardAquired As Boolean = False
    Private KeyBoardState As KeyboardState = Nothing
    ''' <summary>
    ''' Keys seen held by KeyReleased since their last reported release.
    ''' </summary>
    Private keysReleased As New System.Collections.ArrayList()

    Public Sub New(ByVal ContainerWindow As Control)
        Try
            Dev = New Device(SystemGuid.Keyboard)
            Dev.SetCooperativeLevel(ContainerWindow, COOPLEVELKB)
            Dev.Acquire()
            KeyboardAquired = True
        Catch ex As DirectXException
            Console.Write("Could not acquire keyboard:")
            Console.Write(ex.Message)
            If Dev IsNot Nothing Then
                Dev.Dispose()
            End If
            Dev = Nothing
            KeyboardAquired = False
        End Try
    End Sub
    Public Function Poll() As Boolean
        Try
            ' Reacquires after acquisition is lost; any failure, including a device that was never
            ' created, makes Poll return False and keeps the previous snapshot.
            If Not KeyboardAquired Then
                Dev.Acquire()
                KeyboardAquired = True
            End If
            KeyBoardState = Dev.GetCurrentKeyboardState()
            Return True
        Catch
            KeyboardAquired = False
            Return False
        End Try
    End Function
    Public Function KeyPress(ByVal Key As Microsoft.DirectX.DirectInput.Key) As Boolean
        If KeyBoardState IsNot Nothing AndAlso KeyBoardState.Item(Key) Then
            Return True
        End If

        Return False
    End Function
    Public Function KeyReleased(ByVal Key As Microsoft.DirectX.DirectInput.Key) As Boolean

        If KeyBoardState IsNot Nothing Then
            ' A key reports True only on the first up snapshot after a KeyReleased call saw it
            ' held; later calls return False until it is held again.
            If Not KeyBoardState.Item(Key) Then

                If keysReleased.Contains(Key) Then
                    keysReleased.Remove(Key)
                    Return True
                Else
                    Return False
                End If

            Else
                If Not keysReleased.Contains(Key) Then
                    keysReleased.Add(Key)

                End If
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
