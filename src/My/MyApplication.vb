' Logs any unhandled exception's message and stack trace through ___BRDebug, and when the
' application shuts down it runs the log's cleanup to completion.
Imports MyriadNewsPostGardaLin

Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ___BRDebug.Append("Unhandled Exception: " & Environment.NewLine & e.Exception.Message & Environment.NewLine & e.Exception.StackTrace, DebugMode.Normal, DebugIndent.None)
        End Sub

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
            ' Wait blocks until the asynchronous cleanup has finished, before the application
            ' exits.
            ___BRDebug.CleanupAsync().Wait()
        End Sub

    End Class

End Namespace
