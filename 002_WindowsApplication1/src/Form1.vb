''' <summary>
''' When shown, the form creates a Controller whose constructor runs the frame loop, so the Shown
''' handler returns only after that loop ends.
''' </summary>
Public Class Form1
    Dim mainController As Controller
    

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        mainController = New Controller(Me, New Rectangle(Me.Left, Me.Top, Me.ClientSize.Width, Me.ClientSize.Height))
    End Sub
End Class
