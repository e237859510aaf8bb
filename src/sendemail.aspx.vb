' Builds and sends an email that carries a link to a self-destruct message, then records the send
' in the audit trail. On the first load, the page fills an email template with the link, expiry
' and version, sanitizes it, and shows it in an editor. The user picks or types a recipient. The
' send click then stores that recipient, sends the edited content with per-recipient placeholders
' filled in, and writes audit entries. The steps share state through Session, mainly
' SelfDestructID, PasswordID, PasswordListID and the mail server settings, and they end by running
' a client-side script that closes the window.
Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.Threading
Imports System.Web.Security.AntiXss
Imports Ganss.XSS
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpContext
Imports Passwordstate

Public Class selfdestructcreate_sendemail
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The recipient is the combo box's SelectedValue when one is chosen, otherwise the typed Text;
    ''' the send handler, SendEmail and AddAuditingData each apply this same rule, so they all agree
    ''' on the address.
    ''' </summary>
    Protected WithEvents UserCombobox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EmailSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SelfDestructURL As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents d_clip_button As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents RadEditor1 As Global.Telerik.Web.UI.RadEditor
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ValidationSummary1 As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents SendEmailButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents CloseButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The template is only built on the first request; on the send postback, SendEmail reads
        ' whatever content the editor posts back, including the user's edits.
        If Page.IsPostBack = False Then
            QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & ReturnCSSStyling()

            ' With SiteURL "S" and query string SelfDestructURL "abc", the link becomes
            ' "S/selfdestruct/?id=abc"; the same text is reused for the [URL] anchor below.
            SelfDestructURL.Text = Session("SiteURL") & "/selfdestruct/?id=" & Request.QueryString("SelfDestructURL")


            ' Manipulate the Email Body HTML as required ..
            Dim EmailBody As String = ReturnEmailTemplateContent()
            ' The link is used as both the href and the visible text of the anchor that replaces
            ' [URL].
            EmailBody = Replace(EmailBody, "[URL]", "<a href=""" & SelfDestructURL.Text & """ class=""homeLink"">" & SelfDestructURL.Text & "</a>")
            EmailBody = Replace(EmailBody, "[ExpirePeriod]", Request.QueryString("ExpiresIn"))
            EmailBody = Replace(EmailBody, "[Version]", Session("Version"))
            EmailBody = Replace(EmailBody, "[SiteURL]", HttpUtility.HtmlEncode(Session("SiteURL")))

            ' Sanitizing happens once, before the content reaches the editor; recipient
            ' placeholders such as [ToFirstName] and [UserName] survive as plain text so SendEmail
            ' can fill them at send time.
            Dim sanitizer As HtmlSanitizer = New HtmlSanitizer()
            RadEditor1.Content = sanitizer.Sanitize(EmailBody)


            ' Disable the Send button if we are running in PassiveNode mode ..
            If Session("PassiveNode") = True Then
                SendEmailButton.Enabled = False
                SendEmailButton.OnClientClick = Nothing
                SendEmailButton.CssClass = "stLink_Disabled"
            End If
        End If
    End Sub

    Protected Sub SendEmailButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendEmailButton.Click
        Dim strEmailAddress As String = ""

        If UserCombobox.SelectedValue <> "" Then
            strEmailAddress = UserCombobox.SelectedValue
        Else
            strEmailAddress = UserCombobox.Text
        End If


        ' The order matters: the recipient is stored first, then the mail is sent, then it is
        ' audited. If SendEmail throws, auditing and the close script are skipped, but the stored
        ' recipient remains.
        UpdateToEmailAddressFieldSelfDestructMessage(Session("SelfDestructID"), strEmailAddress)

        SendEmail()

        AddAuditingData()

        ' This runs after AddAuditingData, which still needs PasswordID, and then returns the
        ' password list selection to the folder the user came from.
        If Request.QueryString("NavFrom") = "PasswordsHome" Then
            Session("PasswordListID") = Session("PasswordFolderID")
            Session.Remove("PasswordID")
        End If


        ' Calls the page's client function EmailSent() once the response loads.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", "EmailSent();", True)

    End Sub

    Sub SendEmail()
        Dim strEmailBody As String = ""
        Dim smtp As New System.Net.Mail.SmtpClient()

        smtp.Timeout = 300000 ' Set timeout to 5 minutes ..
        smtp.Host = Current.Session("MailServer")
        smtp.Port = Current.Session("MailServerPort")
        ' Session flags are compared as the string "True", so any other value leaves TLS off.
        If Current.Session("MailTLS") = "True" Then smtp.EnableSsl = True

        If Current.Session("MB_SendViaMB") = "True" Then
            smtp.UseDefaultCredentials = False

            If Current.Session("MB_DomainName").ToString() <> "" Then
                smtp.Credentials = New Net.NetworkCredential(Current.Session("MB_DomainName").ToString() & "\" & Current.Session("MB_UserName").ToString(), Current.Session("MB_Password").ToString())
            Else
                smtp.Credentials = New Net.NetworkCredential(Current.Session("MB_UserName").ToString(), Current.Session("MB_Password").ToString())
            End If
        End If
        smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network

        Dim mail As New System.Net.Mail.MailMessage()
        mail.To.Clear()
        mail.IsBodyHtml = True

        Dim ToEmailAddress As String = ""
        If UserCombobox.SelectedValue <> "" Then
            ToEmailAddress = UserCombobox.SelectedValue
        Else
            ToEmailAddress = UserCombobox.Text
        End If


        ' Fill in the recipient details depending on whether the query returns at least 1 user account
        strEmailBody = RadEditor1.Content

        ' The placeholders are filled from the user account matching the address. With no match,
        ' "Hi [ToFirstName]," first becomes "Hi ," and is then collapsed to "Hi,".
        Dim dt As DataTable = QueryUserByEmailAddress(ToEmailAddress)

        If dt.Rows.Count = 0 Then
            strEmailBody = Replace(strEmailBody, "[ToFirstName]", "")
            strEmailBody = Replace(strEmailBody, "Hi ,", "Hi,")
            strEmailBody = Replace(strEmailBody, "[ToUserID]", "")
            strEmailBody = Replace(strEmailBody, "[UserName]", HttpUtility.HtmlEncode(Session("FirstName") & " " & Session("Surname")))
        Else

            ' Replace swaps every occurrence on the first row, so later rows find no placeholders
            ' left and the first matching account's values are the ones used.
            For Each dr As DataRow In dt.Rows
                strEmailBody = Replace(strEmailBody, "[ToFirstName]", HttpUtility.HtmlEncode(dr("FirstName").ToString()))
                strEmailBody = Replace(strEmailBody, "[ToUserID]", dr("UserID").ToString())
                strEmailBody = Replace(strEmailBody, "[UserName]", HttpUtility.HtmlEncode(Session("FirstName") & " " & Session("Surname")))
            Next

        End If
        dt.Dispose()


        ' MailAddress throws on text that is not a valid address, for example a typed name, and
        ' this happens before the Try block, so the click handler stops there.
        mail.To.Add(New System.Net.Mail.MailAddress(ToEmailAddress))

        ' The sender is the configured SMTP address unless the user has an email address and
        ' SendSelfDestructFromUser is "True".
        If Session("EmailAddress") = "" Then
            mail.From = New System.Net.Mail.MailAddress(Session("MB_SMTPAddress"))
        ElseIf Session("SendSelfDestructFromUser") = "True" Then
            mail.From = New System.Net.Mail.MailAddress(Session("EmailAddress"))
        Else
            mail.From = New System.Net.Mail.MailAddress(Session("MB_SMTPAddress"))
        End If

        mail.Subject = EmailSubject.Text
        mail.Body = strEmailBody

        ' Send the email ...
        Try
            ' Finally disposes the message and the client even when Send fails; the exception
            ' still propagates to the click handler.
            smtp.Send(mail)
        Finally
            mail.Dispose()
            smtp.Dispose()
        End Try
    End Sub

    Sub AddAuditingData()
        Dim strAuditDescription As String = ""
        Dim strReason As String
        Dim strEmailAddress As String = ""

        If UserCombobox.SelectedValue <> "" Then
            strEmailAddress = UserCombobox.SelectedValue
        Else
            strEmailAddress = UserCombobox.Text
        End If

        Dim dt As DataTable = New DataTable

        ' An empty PasswordID means the message was sent from the Tools menu and is audited with
        ' list and password IDs of 0. Otherwise, one entry is written per row returned for the
        ' list/password pair, and each entry includes the stored reason.
        If Session("PasswordID") = "" Then
            strAuditDescription = Current.Session("FirstName") & " " & Current.Session("Surname") & " (" & Current.Session("UserID") & ") sent a Self Destruct Message of ID (" & Session("SelfDestructID") & ") from the main Tools Menu "
            strAuditDescription &= "to the email address of " & strEmailAddress & "."
            AddAuditing("Self Destruct Message Sent", strAuditDescription, 0, 0)
        Else
            ' IDs(1) declares two elements: index 0 holds the list ID and index 1 holds the
            ' password ID.
            Dim IDs(1) As String
            IDs(0) = Session("PasswordListID")
            IDs(1) = Session("PasswordID")
            dt = QueryPassword(IDs)

            For Each dr As DataRow In dt.Rows
                ' The reason is re-read for every row, but it depends only on SelfDestructID, so
                ' every row gets the same value.
                strReason = ReturnReason()
                strAuditDescription = Current.Session("FirstName") & " " & Current.Session("Surname") & " (" & Current.Session("UserID") & ") sent a Self Destruct Message of ID (" & Session("SelfDestructID") & ") for the Password Record '" & dr("Title").ToString() & "' (" & dr("PasswordList").ToString & ") "
                strAuditDescription &= "to the email address of " & strEmailAddress & "."
                If strReason <> "" Then strAuditDescription &= " Reason: " & strReason & "."

                AddAuditing("Self Destruct Message Sent", strAuditDescription, Session("PasswordListID"), Session("PasswordID"))
            Next

        End If

        dt.Dispose()

    End Sub

    Function ReturnReason() As String
        Dim strReason As String = ""

        Try
            ' The configured SQL connection string is prefixed with an OLE DB provider name so it
            ' can be opened through OleDb.
            Using myConnWrite As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                ' Open the database
                myConnWrite.Open()

                ' SELECT statement ...
                Dim strSQLStatement As String = "SELECT * FROM [SelfDestruct] "
                strSQLStatement &= "WHERE (SelfDestructID = ?)"

                ' Set up the command with the statement and connection we just created
                Using myCommand As New OleDb.OleDbCommand(strSQLStatement, myConnWrite)


                    ' OleDb binds parameters by position to the "?" marker; the name given here is
                    ' not used for matching.
                    myCommand.Parameters.AddWithValue("SelfDestructID", Session("SelfDestructID"))

                    ' Specify a DataReader which just reads data, and can't be used to write data
                    Using myReader As OleDb.OleDbDataReader = myCommand.ExecuteReader()

                        If myReader.HasRows Then
                            ' If several rows share the ID, the last row's Reason is kept.
                            While myReader.Read
                                strReason = myReader("Reason").ToString
                            End While
                        End If

                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' handle the error
            Current.Session("ErrorCode") = ex.Message
            Current.Session("stacktrace") = ex.StackTrace

            Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
        End Try

        Return strReason
    End Function

    Function ReturnEmailTemplateContent() As String
        Dim EmailBody As String = ""

        Dim dt As DataTable = QueryEmailTemplateByCategory("Self Destruct Message Email")

        ' The redirect passes False, so the response is not ended; Page_Load goes on with an empty
        ' body and EmailSubject is left unchanged.
        If dt.Rows.Count = 0 Then
            Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodBase.GetCurrentMethod().Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            ' Only the last template row's body and subject are kept.
            For Each dr As DataRow In dt.Rows
                EmailBody = dr("EmailBody").ToString()
                EmailSubject.Text = dr("EmailSubject").ToString
            Next
        End If
        dt.Dispose()

        Return EmailBody

    End Function

    ''' <summary>
    ''' Applies the same session restore as a successful send, but skips sending and auditing and
    ''' then calls Close_Window() on the client.
    ''' </summary>
    Protected Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Click
        If Request.QueryString("NavFrom") = "PasswordsHome" Then
            Session("PasswordListID") = Session("PasswordFolderID")
            Session.Remove("PasswordID")
        End If

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", "Close_Window();", True)

    End Sub

End Class
