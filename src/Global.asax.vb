Public Class GlobalApplication
    Inherits HttpApplication

    ' Every system setting reaches the pages through the session, under its own key.
    Sub Session_Start()
        For Each key As String In ConfigurationManager.AppSettings
            Session(key) = ConfigurationManager.AppSettings(key)
        Next
    End Sub
End Class
