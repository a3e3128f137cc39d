Imports System.Text.RegularExpressions
Imports API_Planner_MP
Imports Stubs

' Runs the program's jobs against the stand-ins of stubs/, started once for all the tests.
Public Class PlannerTests
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Bin, "../../../../"))
    Private Shared ReadOnly MailFolder As String = Path.Combine(Path.GetTempPath(), "planner-mail-" & Guid.NewGuid().ToString())

    Shared Sub New()
        Program.Start(MailFolder, {Root & "src/PowerBIv2.sql", Root & "tests/rows.sql"})
    End Sub

    <Fact>
    Public Sub MailsEachPersonTheirUnfinishedTasks()
        Dim exe = Path.Combine(Bin, "APIPlannerMP.exe")
        File.WriteAllText(exe & ".config", File.ReadAllText(Root & "src/App.config").Replace("src/Resources", Root & "src/Resources"))
        Dim run = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
        Assert.True(run.WaitForExit(120000), "the program did not close itself")
        Assert.Equal(0, run.ExitCode)

        Dim mails = Directory.GetFiles(MailFolder, "*.eml").Select(Function(f) File.ReadAllText(f)).ToList()
        Assert.Equal(2, mails.Count) ' none for Caio, who has no address
        Dim ana = mails.Single(Function(m) m.Contains("To: ana@company.example"))
        Dim bruno = mails.Single(Function(m) m.Contains("To: bruno@company.example"))
        Assert.Contains("Subject: Pêndencias - Ana Lima - 1  tarefa em atraso.", Unfold(ana))
        Assert.Contains("Subject: Pêndencias - Bruno Reis - 2  tarefas em atraso.", Unfold(bruno))
        Dim anaHtml = Html(ana)
        Assert.Contains("Revisar contrato", anaHtml)
        Assert.Contains(New DateTime(2026, 11, 2, 9, 30, 0).ToString(), anaHtml)

        Dim brunoHtml = Html(bruno)
        Dim first = brunoHtml.IndexOf("Fechar caixa")
        Assert.True(first > 0 AndAlso brunoHtml.IndexOf("Custo &lt; 10 &amp; margem") > first, "rows out of the queries' order")
        Assert.DoesNotContain("Tarefa pronta", brunoHtml)
        For Each mail In mails
            Assert.Matches("(?i)content-id: <logo_mp\.jpg>", mail)
            Assert.Contains("filename=logo_mp.jpg", mail)
        Next
    End Sub

    <Fact>
    Public Sub GetTokenApiReturnsTheWholeAppToken()
        CheckToken(Form1.get_token_api(), """appid"":""<CLIENT_ID>""")
    End Sub

    <Fact>
    Public Sub UserTokenReturnsTheWholeUserToken()
        CheckToken(Form1.user_token(), """appid"":""<USER_CLIENT_ID>"",""upn"":""planner.user@company.example""")
    End Sub

    Private Shared Sub CheckToken(token As String, claims As String)
        Assert.Equal(TokenServer.LastToken, token)
        Dim parts = token.Split("."c)
        Assert.Equal(3, parts.Length)
        Assert.All(parts, Sub(part) Assert.Matches("^[A-Za-z0-9_-]+$", part))
        Dim payload = parts(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
        Assert.Contains(claims, Encoding.UTF8.GetString(Convert.FromBase64String(payload.PadRight(((payload.Length + 3) \ 4) * 4, "="c))))
    End Sub

    ' The headers with their encoded words (=?utf-8?Q?...?=) decoded.
    Private Shared Function Unfold(mail As String) As String
        Return Regex.Replace(mail, "=\?utf-8\?Q\?(.*?)\?=", Function(m) Uri.UnescapeDataString(m.Groups(1).Value.Replace("="c, "%"c)))
    End Function

    ' The HTML body, decoded from base64.
    Private Shared Function Html(mail As String) As String
        Dim body = Regex.Match(mail, "(?i)text/html; charset=utf-8\r\ncontent-transfer-encoding: base64\r\n\r\n([A-Za-z0-9+/=\r\n]+)").Groups(1).Value
        Return Encoding.UTF8.GetString(Convert.FromBase64String(body))
    End Function
End Class
