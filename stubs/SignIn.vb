' Stand-in for the product's sign-in and for the window that opens this one (at /signin.axd): copies
' its query string into the session, then goes on to ReturnUrl.
Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each key As String In context.Request.QueryString
            context.Session(key) = context.Request.QueryString(key)
        Next
        context.Response.Redirect(context.Request.QueryString("ReturnUrl"))
    End Sub
End Class
