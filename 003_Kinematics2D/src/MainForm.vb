' Starts the program from the form's Shown event. When isDebugging is set, trace output goes to a
' new timestamped report file. The handler then titles the window and builds the shared Controller
' from the form and its current position and client size.
Imports System.Math
Imports System.Windows.Forms.Form
Imports System.Drawing
Imports Microsoft.DirectX.DirectInput
Imports Kinematics2D.KeyboardEngine
Imports Kinematics2D.GraphicsHandler
Imports Kinematics2D.My.Resources
Imports System.Diagnostics
Imports System.IO


Public Class MainForm
    ''' <summary>
    ''' Set on Shown and reachable without a form reference.
    ''' </summary>
    Public Shared mainController As Controller

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    End Sub

    Public Shared isDebugging As Boolean = False

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        ' Fields are not zero-padded, so a time of 14:05:09 ends the name in -14-5-9.
        Dim tempString As String = ""
        With Date.Now
            tempString &= CStr(.Month)
            tempString &= "-"
            tempString &= CStr(.Day)
            tempString &= "-"
            tempString &= CStr(.Year)
            tempString &= "-"
            tempString &= CStr(.Hour)
            tempString &= "-"
            tempString &= CStr(.Minute)
            tempString &= "-"
            tempString &= CStr(.Second)
        End With
        ' Trace messages, including the E1 and E2 terminations, reach a file only while
        ' debugging; File.Create overwrites an existing file.
        If isDebugging Then
            ' Writes each message immediately, so the file keeps everything traced before the
            ' program ends.
            Trace.AutoFlush = True
            Trace.Listeners.Add(New TextWriterTraceListener(System.IO.File.Create("Runtime report " & tempString & ".txt")))
        End If


        Me.Text = "Kinematics 2D, VB.NET 2005 Production, v. " & System.Windows.Forms.Application.ProductVersion

        ' Built on Shown rather than in a constructor, so the form's handle and client size exist
        ' when it is created.
        mainController = New Controller(Me, New Rectangle(Me.Left, Me.Top, Me.ClientSize.Width, Me.ClientSize.Height))
    End Sub
End Class
