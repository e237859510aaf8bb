Namespace Passwordstate
    ' The data code the pages call, run through the provider that the connection string names.
    Public Module Common
        ''' <summary>
        ''' Each call opens and disposes its own connection, made by the provider factory that the
        ''' "PasswordstateConnectionString" entry names, so calls share no connection or
        ''' transaction. Only text starting with SELECT is read into the table; any other statement
        ''' runs through ExecuteNonQuery, and the table comes back empty, with no columns.
        ''' </summary>
        Private Function Execute(sql As String, ParamArray values() As Object) As DataTable
            Dim settings = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString")
            Dim result As New DataTable
            Using connection = DbProviderFactories.GetFactory(settings.ProviderName).CreateConnection()
                connection.ConnectionString = settings.ConnectionString
                connection.Open()
                Dim command = connection.CreateCommand()
                command.CommandText = sql
                ' The values fill @p0, @p1, ... in order.
                For i = 0 To values.Length - 1
                    Dim parameter = command.CreateParameter()
                    parameter.ParameterName = "@p" & i
                    parameter.Value = values(i)
                    command.Parameters.Add(parameter)
                Next
                ' StartsWith is case-sensitive, so text such as "select ..." or text with a
                ' leading space would run as a non-query and return an empty table.
                If sql.StartsWith("SELECT") Then result.Load(command.ExecuteReader()) Else command.ExecuteNonQuery()
            End Using
            Return result
        End Function

        ' A session with no signed-in user has timed out.
        Public Sub QuerySessionStatus(PagePath As String)
            ' In Visual Basic an unset session value compares equal to "", so a missing UserID
            ' also redirects. Redirect with one argument ends the response, so the calling page
            ' does no more.
            If HttpContext.Current.Session("UserID") = "" Then HttpContext.Current.Response.Redirect("/error/sessiontimeout.aspx")
        End Sub

        Public Function ReturnCSSStyling() As String
            Return "<link href=""/style.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

        Public Function QueryEmailTemplateByCategory(Category As String) As DataTable
            Return Execute("SELECT EmailSubject, EmailBody FROM EmailTemplates WHERE Category = @p0", Category)
        End Function

        Public Function QueryUserByEmailAddress(EmailAddress As String) As DataTable
            Return Execute("SELECT UserID, FirstName FROM UserAccounts WHERE EmailAddress = @p0", EmailAddress)
        End Function

        ' IDs(0) is the list's ID, IDs(1) the record's.
        Public Function QueryPassword(IDs() As String) As DataTable
            ' CInt converts both IDs before the query runs, so a non-numeric ID throws, and so
            ' does an IDs array with fewer than two entries. The JOIN returns no row for a record
            ' whose list row does not exist.
            Return Execute("SELECT p.Title, l.PasswordList FROM Passwords p JOIN PasswordLists l ON l.PasswordListID = p.PasswordListID WHERE p.PasswordListID = @p0 AND p.PasswordID = @p1", CInt(IDs(0)), CInt(IDs(1)))
        End Function

        Public Sub UpdateToEmailAddressFieldSelfDestructMessage(SelfDestructID As Integer, EmailAddress As String)
            ' An unknown SelfDestructID updates no row and raises no error.
            Execute("UPDATE SelfDestruct SET ToEmailAddress = @p0 WHERE SelfDestructID = @p1", EmailAddress, SelfDestructID)
        End Sub

        Public Sub AddAuditing(Activity As String, Description As String, PasswordListID As Integer, PasswordID As Integer)
            ' The timestamp comes from the database clock, and the tests order audit entries by
            ' it.
            Execute("INSERT INTO Auditing (DateTime, Activity, Description, PasswordListID, PasswordID) VALUES (CURRENT_TIMESTAMP, @p0, @p1, @p2, @p3)", Activity, Description, PasswordListID, PasswordID)
        End Sub

        Public Sub AddDebugInfoData(Category As String, Message As String, Type As String)
            Execute("INSERT INTO DebugInfo (DateTime, Category, Message, Type) VALUES (CURRENT_TIMESTAMP, @p0, @p1, @p2)", Category, Message, Type)
        End Sub
    End Module
End Namespace
