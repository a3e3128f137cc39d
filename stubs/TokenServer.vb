' Stand-in for the Microsoft identity platform's token endpoint (a sign-in service, not rebuilt here). It answers
' a POST to /<tenant>/oauth2/v2.0/token in the real service's JSON shape with a new JWT-shaped access token whose
' payload names the requesting app (appid) and, for the password grant, the user (upn). It checks no secret.
Public Class TokenServer
    ' The delegated Microsoft Graph permissions that the tenant has granted to the app.
    Private Const GrantedScope = "Calendars.Read Calendars.ReadWrite Contacts.Read Directory.Read.All Files.Read Files.Read.All Files.ReadWrite Files.ReadWrite.All Group.Read.All Group.ReadWrite.All GroupMember.Read.All Mail.Read Mail.ReadWrite Mail.Send MailboxSettings.Read Notes.Read Notes.ReadWrite People.Read Presence.Read Sites.Read.All Sites.ReadWrite.All Tasks.Read Tasks.Read.Shared Tasks.ReadWrite Tasks.ReadWrite.Shared Team.ReadBasic.All Channel.ReadBasic.All ChannelMessage.Read.All Chat.Read Chat.ReadWrite TeamMember.Read.All User.Read User.Read.All User.ReadBasic.All User.ReadWrite Reports.Read.All Directory.AccessAsUser.All OnlineMeetings.Read Application.Read.All AuditLog.Read.All profile openid email"
    Private ReadOnly listener As New HttpListener()
    Public Shared Property LastToken As String

    Public Sub New()
        listener.Prefixes.Add("http://127.0.0.1:8400/")
        listener.Start()
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(result As IAsyncResult)
        Dim context = listener.EndGetContext(result)
        listener.BeginGetContext(AddressOf Answer, Nothing)
        Dim form As New Dictionary(Of String, String)
        For Each pair In New StreamReader(context.Request.InputStream).ReadToEnd().Split("&"c)
            Dim nameValue = pair.Replace("+"c, " "c).Split("="c)
            form(Uri.UnescapeDataString(nameValue(0))) = Uri.UnescapeDataString(nameValue.Last())
        Next
        Dim json = ""
        If context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath.EndsWith("/oauth2/v2.0/token") Then
            Dim password = form("grant_type") = "password"
            Dim payload = "{""appid"":""" & Escape(form("client_id")) & """," &
                If(password, """upn"":""" & Escape(form("userName")) & """,", "") &
                """iat"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds() & ",""jti"":""" & Guid.NewGuid().ToString() & """}"
            Dim token = Base64Url(Encoding.UTF8.GetBytes("{""typ"":""JWT"",""alg"":""none""}")) & "." &
                Base64Url(Encoding.UTF8.GetBytes(payload)) & "." & Base64Url(Guid.NewGuid().ToByteArray())
            LastToken = token
            json = "{""token_type"":""Bearer""," & If(password, """scope"":""" & GrantedScope & """,", "") &
                """expires_in"":3599,""ext_expires_in"":3599,""access_token"":""" & token & """}"
        Else
            context.Response.StatusCode = 404
        End If
        Dim body = Encoding.UTF8.GetBytes(json)
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    Private Shared Function Escape(value As String) As String
        Return value.Replace("\", "\").Replace("""", "\""")
    End Function

    Private Shared Function Base64Url(data As Byte()) As String
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function
End Class
