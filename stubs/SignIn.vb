' A stand-in for the hospital system's sign-in service, which is not part of this page: it asks for
' a hospital code, keeps it in Session("HoCode") and returns to the page that sent the visitor here.
Public Class SignIn
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal ctx As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        If ctx.Request.HttpMethod = "POST" Then
            ctx.Session("HoCode") = ctx.Request.Form("HoCode")
            ctx.Response.Redirect(ctx.Request.QueryString("ReturnUrl"))
        Else
            ctx.Response.Write("<form method='post'>Hospital code: <input name='HoCode' autofocus> <button>Sign in</button></form>")
        End If
    End Sub
End Class
