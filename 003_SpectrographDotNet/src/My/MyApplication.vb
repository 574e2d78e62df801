' On startup, keeps the application running until every open form has closed.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            ' Closing only the main form therefore does not end the application.
            Me.ShutdownStyle = ShutdownMode.AfterAllFormsClose
        End Sub

    End Class

End Namespace
