' Writes an informational trace message when the application shuts down.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
            Trace.TraceInformation("M2")
        End Sub

    End Class

End Namespace
