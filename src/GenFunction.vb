Public Class GenFunction

    ' Sends a visitor whose session holds no hospital code to the hospital system's sign-in, which returns here.
    Public Sub CheckSession()
        Dim ctx As System.Web.HttpContext = System.Web.HttpContext.Current
        If String.IsNullOrEmpty(CType(ctx.Session("HoCode"), String)) Then
            ctx.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & System.Web.HttpUtility.UrlEncode(ctx.Request.RawUrl))
        End If
    End Sub

    Public Function ConvertToDate(ByVal sText As String, ByRef dDate As Date, ByVal sFormat As String) As Boolean
        Return Date.TryParseExact(sText, sFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dDate)
    End Function

    ' Appends a line to the log file that the LogFile setting names.
    Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sPage As String, ByVal sUser As String)
        Dim sFile As String = System.Web.Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        IO.File.AppendAllText(sFile, String.Join(" | ", Now.ToString("yyyy-MM-dd HH:mm:ss"), sMessage, sPage, sUser, ex.ToString()) & Environment.NewLine)
    End Sub
End Class
