' Drives the site that ./run test starts; checks rows in PostgreSQL and mail in mail.log.
Public Class SendEmailTests
    Const Window = "/sendemail.aspx?SelfDestructURL=tok&ExpiresIn=7 days"
    ''' <summary>
    ''' This relative path is resolved from the test process's working directory, four folders up.
    ''' </summary>
    Const MailLog = "../../../../mail.log"

    Shared Sub New()
        ' The shared constructor runs once, before the class is first used. The NOT EXISTS guard
        ' keeps reruns against the same database from adding another Ann, which would otherwise
        ' show up as a second "Ann Lee" option.
        Sql("INSERT INTO UserAccounts (FirstName, Surname, EmailAddress) SELECT 'Ann', 'Lee', 'ann@example.com' WHERE NOT EXISTS (SELECT 1 FROM UserAccounts WHERE FirstName = 'Ann')")
    End Sub

    ' Runs text with $1, $2, ... set to values; gives the first value it returns.
    Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using connection As New NpgsqlConnection("Host=localhost;Database=security;Username=security;Password=security")
            connection.Open()
            Dim command As New NpgsqlCommand(text, connection)
            For Each value In values
                ' The unnamed Npgsql parameters bind by position to $1, $2 and so on.
                command.Parameters.Add(New NpgsqlParameter With {.Value = value})
            Next
            ' If the query returns no row, ExecuteScalar gives Nothing; if it returns a SQL NULL,
            ' it gives DBNull.
            Return command.ExecuteScalar()
        End Using
    End Function

    ' Signs a new session in with the values and opens the window.
    Shared Function Open(values As String, ByRef page As String, Optional window As String = Window) As HttpClient
        ' The client's default handler keeps cookies, so the session that the sign-in creates
        ' stays in use for the later postbacks made with this client.
        Dim client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
        ' The sign-in handler stores every query value in the session and then redirects, and
        ' HttpClient follows that redirect. The page returned here is therefore the window's HTML.
        ' The fixed user fields come before the caller's values.
        page = client.GetStringAsync("/signin.axd?UserID=2&FirstName=Sam&Surname=Roe&EmailAddress=sam@example.com&" & values & "&ReturnUrl=" & Uri.EscapeDataString(window)).Result
        Return client
    End Function

    ' Posts the page back through the button.
    Shared Function PostBack(client As HttpClient, page As String, button As String, Optional recipient As String = "") As HttpResponseMessage
        ' The form is built from every input whose name comes before its value, which takes in the
        ' hidden view-state fields that WebForms needs to accept a postback. ToDictionary throws
        ' if two inputs share a name.
        Dim form = Regex.Matches(page, "<input[^>]*name=""([^""]*)""[^>]*value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' Naming the control in __EVENTTARGET makes the page raise that control's postback event,
        ' just as a __doPostBack call would.
        form("__EVENTTARGET") = button
        form("UserCombobox") = recipient
        ' The action attribute is HTML-decoded because the page writes each & in it as &amp;.
        Return client.PostAsync(WebUtility.HtmlDecode(Regex.Match(page, "action=""([^""]*)""").Groups(1).Value), New FormUrlEncodedContent(form)).Result
    End Function

    ' A new message, with a password record in its list.
    Shared Function Message() As String
        Dim list = Sql("INSERT INTO PasswordLists (PasswordList) VALUES ('Servers') RETURNING PasswordListID")
        ' Each call creates a new list, message and record, so tests never share rows. The result
        ' looks like "SelfDestructID=5&PasswordListID=3&PasswordID=9", with the message ID always
        ' first.
        Return $"SelfDestructID={Sql("INSERT INTO SelfDestruct (Reason) VALUES ('Handover') RETURNING SelfDestructID")}&PasswordListID={list}&PasswordID={Sql("INSERT INTO Passwords (PasswordListID, Title) VALUES ($1, 'Mail server') RETURNING PasswordID", list)}"
    End Function

    ' The list/record IDs of the message's audit entries that end so, oldest first.
    Shared Function Audits(values As String, description As String) As String
        ' The first number in values is the SelfDestructID. For example, with
        ' "SelfDestructID=5&..." and the description "%", the pattern becomes "%Message of ID (5)
        ' %". When nothing matches, string_agg yields NULL, and Convert.ToString turns that DBNull
        ' into "".
        Return Convert.ToString(Sql("SELECT string_agg(PasswordListID || '/' || PasswordID, ' ' ORDER BY DateTime) FROM Auditing WHERE Description LIKE $1", $"%Message of ID ({Regex.Match(values, "\d+")}) {description}"))
    End Function

    Shared Function Recipient(values As String) As String
        Return Sql("SELECT ToEmailAddress FROM SelfDestruct WHERE SelfDestructID = $1", CInt(Regex.Match(values, "\d+").Value))
    End Function

    ' Opens the window and sends; gives the mail that came meanwhile.
    Shared Function Send(values As String, recipient As String, Optional ByRef answer As String = "") As String
        Dim page As String
        Dim client = Open(values, page)
        ' The log length taken before the post marks where this send's mail starts, so Substring
        ' returns only the text added after it.
        Dim before = New FileInfo(MailLog).Length
        Dim response = PostBack(client, page, "SendEmailButton", recipient)
        ' Concatenation turns the status code into its number, so a failure reads as "500"
        ' followed by the body.
        answer = response.StatusCode & response.Content.ReadAsStringAsync().Result
        Return File.ReadAllText(MailLog).Substring(before)
    End Function

    <Fact>
    Sub OpensTheWindowFromTheTemplate()
        ' Only the first template's body is kept, and the restore writes it back to every template
        ' row.
        Dim body = Sql("SELECT EmailBody FROM EmailTemplates")
        Dim page As String
        Sql("UPDATE EmailTemplates SET EmailBody = EmailBody || '<script>alert(1)</script>'")
        Try
            Open("", page)
        Finally
            Sql("UPDATE EmailTemplates SET EmailBody = $1", body)
        End Try
        Assert.Contains("value=""http://localhost:8080/selfdestruct/?id=tok""", page)
        Assert.Contains("expires in 7 days", page)
        Assert.Contains("version 1.0", page)
        Assert.Contains("value=""A message for you that will self destruct""", page)
        Assert.Contains("<option value=""Ann Lee"" />", page)
        Assert.DoesNotContain("alert(1)", page)
    End Sub

    <Fact>
    Sub SendsTheEmailAndAuditsIt()
        Dim values = Message(), answer As String
        Dim mail = Send(values, "Ann Lee", answer)
        Assert.Matches("(?m)^EmailSent\(\);", answer)
        Assert.Contains("From: sam@example.com", mail)
        Assert.Contains("To: ann@example.com", mail)
        Assert.Contains("<p>Hi Ann,</p>", mail)
        Assert.Equal("ann@example.com", Recipient(values))
        Assert.Matches("^[1-9]\d*/[1-9]\d*$", Audits(values, "for the Password Record 'Mail server' (Servers) to the email address of ann@example.com. Reason: Handover."))
        ' A typed address is matched to this account, so the greeting must show its first name
        ' with the ampersand HTML-encoded.
        Sql("INSERT INTO UserAccounts (FirstName, EmailAddress) VALUES ('R&D', 'rd@example.com')")
        Assert.Contains("<p>Hi R&amp;D,</p>", Send(Message(), "rd@example.com"))
    End Sub

    <Fact>
    Sub ClosesTheWindow()
        Dim page As String
        Dim client = Open("", page)
        Assert.Matches("(?m)^Close_Window\(\);", PostBack(client, page, "CloseButton").Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Sub OpensOnlyForASignedInSessionWithATemplate()
        ' A client that never signed in has no UserID in its session, so the request lands on the
        ' time-out page.
        Assert.Contains("timed out", New HttpClient().GetStringAsync("http://127.0.0.1:8080" & Window).Result)
        Dim page As String
        Open("PassiveNode=True", page)
        Assert.Contains("class=""aspNetDisabled stLink_Disabled"">", page)
        ' With PassiveNode set, the send button renders disabled and has no postback script.
        Assert.DoesNotContain("SendEmailButton&#39;", page)
        ' Moving every template out of its category leaves the template query empty for the page.
        Sql("UPDATE EmailTemplates SET Category = 'None'")
        Try
            Open("", page)
        Finally
            Sql("UPDATE EmailTemplates SET Category = 'Self Destruct Message Email'")
        End Try
        Assert.Contains("could not be found", page)
    End Sub

    <Fact>
    Sub SendsToATypedAddressWithoutAccountOrRecord()
        ' Only "SelfDestructID=n" is kept, so the session has no list or record IDs and the audit
        ' entry stores 0/0.
        Dim values = Message().Split("&"c)(0)
        Dim mail = Send(values, "nobody@example.com")
        Assert.Contains("<p>Hi,</p>", mail)
        Assert.Contains("Your user ID: </p>", mail)
        Assert.Equal("0/0", Audits(values, "from the main Tools Menu to the email address of nobody@example.com."))
    End Sub

    <Fact>
    Sub StopsAtAMalformedAddressAfterStoringIt()
        Dim values = Message(), answer As String
        Assert.Equal("", Send(values, "not an address", answer))
        ' The send fails after the address has already been stored, so no mail and no audit entry
        ' appear, yet ToEmailAddress still holds the text.
        Assert.StartsWith("500", answer)
        Assert.Equal("", Audits(values, "%"))
        Assert.Equal("not an address", Recipient(values))
    End Sub

    <Fact>
    Sub DropsTheRecordAfterSendingFromPasswordsHome()
        Dim values = Message(), page As String
        Dim client = Open(values, page, Window & "&NavFrom=PasswordsHome")
        PostBack(client, page, "SendEmailButton", "Ann Lee")
        PostBack(client, page, "SendEmailButton", "Ann Lee")
        ' Both posts reuse the same page state. Only the first audit entry carries the record,
        ' which shows the record is removed from the session after the first send.
        Assert.Matches("^[1-9]\d*/[1-9]\d* 0/0$", Audits(values, "%"))
    End Sub
End Class
