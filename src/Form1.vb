' Sends each Planner task owner an HTML e-mail listing their unfinished tasks, running once when
' the form loads and then closing itself. The load handler reads one row per responsible user from
' the task table. For each user it runs a second query on its own connection to fetch that user's
' open tasks, with plan, bucket and mailbox address, and encodes each task as an HTML table row.
' When an address was found, the table is wrapped in a page with an inline logo and sent over
' authenticated SMTP. The wait helper keeps the window repainting between steps, so the status
' text box shows progress as it goes.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports RestSharp

Imports System.Net.Mail

Public Class Form1
    ''' <summary>
    ''' Holds the outer per-user reader open for the whole run of the load handler.
    ''' </summary>
    Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PowerBIv2").ConnectionString)
    ''' <summary>
    ''' Used for the per-user task query while the reader on connection is still open. Without MARS
    ''' a connection allows only one open reader at a time, so the inner query cannot share the
    ''' first connection.
    ''' </summary>
    Dim connection2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PowerBIv2").ConnectionString)
    Dim connection3 As New SqlConnection(ConfigurationManager.ConnectionStrings("PowerBIv2").ConnectionString)
    Dim clientid As String = "<CLIENT_ID>" 'your client id
    Dim groupid As String = "<GROUP_ID>"
    ''' <summary>
    ''' Start time for wait, stored in the form rather than locally, so a wait started from an event
    ''' raised during DoEvents would reset the deadline of the outer wait.
    ''' </summary>
    Dim wait_start As Date

    ''' <summary>
    ''' Pauses without blocking the UI thread by spinning until the UTC deadline passes, pumping the
    ''' message queue on each pass. Labels, images and the form stay painted, but the loop keeps one
    ''' CPU core busy. The deadline uses UTC, so a local clock change such as daylight saving does
    ''' not stretch or cut short the pause.
    ''' </summary>
    Sub wait(ByVal seconds As Single)
        wait_start = Date.UtcNow
        Do While Date.UtcNow < wait_start.AddSeconds(seconds)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Posts a client-credentials request to the endpoint in the TokenUrl setting. It keeps the
    ''' response text from character 79 onward, minus the last two characters. For example, a
    ''' 200-character response gives token_length 121 and Substring(79, 119), which covers
    ''' characters 79 to 197.
    ''' </summary>
    Shared Function get_token_api()
        Dim client = New RestClient(ConfigurationManager.AppSettings("TokenUrl"))
        client.Timeout = -1
        Dim request = New RestRequest(Method.POST)
        request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
        request.AddHeader("SdkVersion", "postman-graph/v1.0")
        request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
        request.AddHeader("Cookie", "<COOKIE>")
        request.AddParameter("grant_type", "client_credentials")
        request.AddParameter("client_id", "<CLIENT_ID>")
        request.AddParameter("client_secret", "<CLIENT_SECRET>")
        request.AddParameter("scope", "https://graph.microsoft.com/.default")
        Dim response = client.Execute(request)
        Dim response_content = response.Content
        Dim token_length As Integer = response_content.Length - 79
        Dim token As String = response_content.Substring(79, token_length - 2)

        Return token

    End Function

    ''' <summary>
    ''' Builds the same kind of request with the password grant and a user name and password. It
    ''' cuts the token the same way, starting at character 779 and dropping the last two characters,
    ''' so the response must be longer than 780 characters or Substring throws.
    ''' </summary>
    Shared Function user_token()
        Dim client = New RestClient(ConfigurationManager.AppSettings("TokenUrl"))
        client.Timeout = -1
        Dim request = New RestRequest(Method.POST)
        request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
        request.AddHeader("SdkVersion", "postman-graph/v1.0")
        request.AddHeader("Cookie", "<COOKIE>")
        request.AddParameter("grant_type", "password")
        request.AddParameter("client_id", "<USER_CLIENT_ID>")
        request.AddParameter("client_secret", "<USER_CLIENT_SECRET>")
        request.AddParameter("scope", "https://graph.microsoft.com/.default")
        request.AddParameter("userName", "planner.user@company.example")
        request.AddParameter("password", "<USER_PASSWORD>")
        Dim response = client.Execute(request)

        Dim response_content = response.Content

        Dim token_length As Integer = response_content.Length - 779
        Dim token As String = response_content.Substring(779, token_length - 2)

        Return token

    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Visible = False
        ' Load runs before the form is first shown, so the form is shown explicitly here.
        ' Otherwise the 5-second wait would pass with no window on screen.
        Me.Show()
        wait(5)
        TextBox1.Visible = True


        Dim body As String = ""
        Dim email As String = ""

        'Importa usuário por usuário que tem pendências no planner
        Dim cmd1 = New SqlCommand("SELECT  
	                                        user_resp, 
	                                        CONCAT('Pêndencias - ',[user_resp_name], ' - ', COUNT( DISTINCT[id_Task]), IIF(COUNT( DISTINCT[id_Task]) = 1,'  tarefa em atraso.', '  tarefas em atraso.')) Cabecalho
                                        FROM PowerBIv2..VB_Planner_Tasks 
                                        WHERE CASE
			                                        WHEN [startDateTime] IS NULL AND [completedDateTime] IS NULL THEN 'Tarefa Não iniciada'
			                                        WHEN [startDateTime] IS NOT NULL AND [completedDateTime] IS NULL THEN 'Tarefa Em Andamento'
			                                        WHEN [completedDateTime] IS NOT NULL THEN 'Tarefa Finalizada'
			
	                                           END <> 'Tarefa Finalizada'
                                        GROUP BY user_resp, [user_resp_name]", connection)
        ' The outer query returns one row per user with at least one task whose completedDateTime
        ' is null. The CASE only tests whether it is 'Tarefa Finalizada', so it reduces to that
        ' null check. Cabecalho becomes the subject: for example, 3 distinct task ids give the
        ' plural wording and 1 gives the singular.
        connection.Open()
        Dim dr1 As SqlDataReader = cmd1.ExecuteReader()
        While dr1.Read 'For each user

            Dim user_resp As String = dr1("user_resp").ToString
            Dim titulo As String = dr1("Cabecalho").ToString
            ' Cleared for each user, so an address read for the previous user cannot be reused
            ' when this user's inner query returns no rows.
            email = ""

            'Puxa cada tarefa atrasada por usuário que será colocado no body

            connection2.Open()
            ' Inner joins drop any task whose plan, bucket or directory user row is missing. Rows
            ' come sorted by plan, then bucket, then creation date, and the table keeps that
            ' order.
            Dim cmd2 = New SqlCommand("SELECT  
                                                   P.[title_plan] PlanoTrabalho
	                                              ,B.name AreaResponsavel
	                                              ,[title] Atividade
	                                              ,[user_resp_name] ResponsavelTarefa
	                                              ,[createdDateTime] DataCriacao
                                                  ,[startDateTime] InicioTarefa
                                                  ,[dueDateTime] DataLimite
                                                  ,[completedDateTime] FinalTarefa
                                                  ,[priority] Prioridade
                                                  ,T.[creator_name] CriadorTarefa
	                                              ,CASE
			                                            WHEN [startDateTime] IS NULL AND [completedDateTime] IS NULL THEN 'Tarefa Não iniciada'
			                                            WHEN [startDateTime] IS NOT NULL AND [completedDateTime] IS NULL THEN 'Tarefa Em Andamento'
			                                            WHEN [completedDateTime] IS NOT NULL THEN 'Tarefa Finalizada'
			
	                                               END as Status
	                                               ,U.mail Email
      
                                            FROM PowerBIv2..VB_Planner_Tasks T
                                            INNER JOIN PowerBIv2..VB_Planner_Plans P ON P.plan_id = T.planid
                                            INNER JOIN PowerBIv2..VB_Planner_Buckets B ON B.id = T.bucketid
                                            INNER JOIN PowerBIv2..VB_Usuarios_Azure U ON U.id = T.user_resp
                                            WHERE user_resp = @user AND CASE
			                                                                WHEN [startDateTime] IS NULL AND [completedDateTime] IS NULL THEN 'Tarefa Não iniciada'
			                                                                WHEN [startDateTime] IS NOT NULL AND [completedDateTime] IS NULL THEN 'Tarefa Em Andamento'
			                                                                WHEN [completedDateTime] IS NOT NULL THEN 'Tarefa Finalizada'
	                                                                     END <> 'Tarefa Finalizada'
                                            ORDER BY P.[title_plan] ASC, B.name ASC,[createdDateTime] ASC", connection2)
            Dim param = cmd2.Parameters.Add("@user", SqlDbType.VarChar)
            ' An empty user_resp is sent as NULL. Under default ANSI_NULLS, "user_resp = NULL"
            ' matches no rows, so no address is found and no e-mail goes out.
            param.Value = If(user_resp = "", DBNull.Value, user_resp)
            Dim dr2 As SqlDataReader = cmd2.ExecuteReader()

            'Construção do formato do Body: 

            body = "<table border='3'>" & vbNewLine
            body = body & "<tbody>" & vbNewLine
            'Criação das colunas
            body = body & "<tr>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>PlanoTrabalho</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>AreaResponsavel</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>Atividade</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>ResponsavelTarefa</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>DataCriacao</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>InicioTarefa</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>DataLimite</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>Prioridade</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>CriadorTarefa</strong></td>" & vbNewLine
            body = body & "<td style='text-align: center;'><strong>Status</strong></td>" & vbNewLine
            While dr2.Read
                ' All rows share the same user_resp and therefore the same joined address, so the
                ' value left after the last row is the recipient.
                email = dr2("Email").ToString
                TextBox1.Text = "Enviando email para " & dr2("ResponsavelTarefa").ToString & " " & "(" & email & ")"

                ' One-second pause per task with the message queue pumped, so the status text
                ' repaints. A user with 10 open tasks takes at least 10 seconds.
                wait(1)
                'CONSTRUÇÃO DO BODY
                body = body & "<tr>" & vbNewLine
                ' Each value is HTML-encoded, so characters such as < or & in task titles or names
                ' cannot break the table markup. Dates and priority appear as the reader's default
                ' ToString text.
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("PlanoTrabalho").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("AreaResponsavel").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: left;'>" & System.Net.WebUtility.HtmlEncode(dr2("Atividade").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("ResponsavelTarefa").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("DataCriacao").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("InicioTarefa").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("DataLimite").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("Prioridade").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("CriadorTarefa").ToString) & "</td>" & vbNewLine
                body = body & "<td style='text-align: center;'>" & System.Net.WebUtility.HtmlEncode(dr2("Status").ToString) & "</td>" & vbNewLine
                body = body & "</tr>" & vbNewLine
            End While
            dr2.Close()
            connection2.Close()
            ' connection2 is already closed above this line. That matters because Continue While
            ' jumps to the next user, whose first step opens connection2 again.
            If email = "" Then Continue While ' no task row with an address (no directory record): nobody to send to

            body = body & "</tbody>" & vbNewLine
            body = body & "</table>" & vbNewLine

            ''      ''      ''      ''      ''      ''      ''      ''      ''      ''      ''
            '' CONSTRUIR O HTMLBODY DO EMAIL E ENVIAR

            Dim SmtpMail As New SmtpClient ' variável criada para fazer a comunicação com o outlook!

            ' A new client and message are created for each user and disposed after sending.
            Dim EmailMsg As MailMessage = New MailMessage 'Variável criada para construir a mensagem 

            ' Autentificação.
            SmtpMail.UseDefaultCredentials = False 'Parâmetro necessário pra enviar pelo OUTLOOK
            SmtpMail.Credentials = New System.Net.NetworkCredential("reports@company.example", "<SMTP_PASSWORD>")
            ' Port 587 with EnableSsl makes SmtpClient upgrade the plain connection with STARTTLS
            ' before it authenticates.
            SmtpMail.Port = 587
            SmtpMail.EnableSsl = True 'OBRIGATÓRIO PARA O OUTLOOK
            SmtpMail.Host = ConfigurationManager.AppSettings("SmtpHost")

            'PRIMEIRO MONTA O CABEÇA DO EMAIL DEPOIS CONSTROI O BODY

            EmailMsg.From = New MailAddress("Gestão da Informação Empresa Exemplo <reports@company.example>") 'Nome + e-mail

            ' The address comes from the directory join and is parsed by MailAddress, which throws
            ' on a malformed value.
            EmailMsg.To.Add(email) ' Pra quem esta indo o email 

            EmailMsg.Subject = titulo 'Assunto

            EmailMsg.IsBodyHtml = True 'mensagem em modo HTML'

            'Colocar Imagem no emaiL:
            Dim img1 As Attachment = New Attachment(ConfigurationManager.AppSettings("LogoFile"))
            img1.ContentId = "logo_mp.jpg" ' referenced by <img src = 'cid:logo_mp.jpg'> in the body
            ' The logo is read from the path in the LogoFile setting, so the file must exist on the
            ' machine running this.
            EmailMsg.Attachments.Add(img1) 'coloca imagem

            'Monta o HTML completo do email com a tabela
            Dim logo_html As String = "<p><img src = 'cid:logo_mp.jpg'></p>"
            Dim html_body As String = ""
            ' The current year goes into the footer line at the end of the body.
            Dim ano As String = CStr(Today.Year)
            html_body = html_body & "<!DOCTYPE html>" & vbNewLine
            ' Declares UTF-8, so the accented Portuguese text renders correctly in mail clients.
            html_body = html_body & "<meta http-equiv='Content-Type' content='text/html; charset=utf-8'/>" & vbNewLine
            html_body = html_body & "<HTML><BODY>" & vbNewLine
            html_body = html_body & logo_html & vbNewLine
            html_body = html_body & "<p>&nbsp;</p>" & vbNewLine
            html_body = html_body & "<h2>TAREFAS DE TRABALHO PENDENTES NO PLANNER</h2>" & vbNewLine
            html_body = html_body & "<p>&nbsp;</p>" & vbNewLine
            html_body = html_body & "<p>Bom dia,</p>" & vbNewLine
            html_body = html_body & "<p>Segue abaixo resumo das suas tarefas pendentes no Planner.</p>" & vbNewLine
            html_body = html_body & "<p>&nbsp;</p>" & vbNewLine
            html_body = html_body & body & vbNewLine
            html_body = html_body & "<p>&nbsp;</p>" & vbNewLine
            html_body = html_body & "<p>&nbsp;</p>" & vbNewLine
            html_body = html_body & "<p>Equipe de Gestão da Informação - Empresa Exemplo " & ano & ".</p>" & vbNewLine
            html_body = html_body & "</BODY></HTML>"

            EmailMsg.Body = html_body
            ' Sending is synchronous, so the next user is read only after the server has accepted
            ' this message.
            SmtpMail.Send(EmailMsg)
            img1.Dispose() ' releases the logo file
            EmailMsg.Dispose()
            SmtpMail.Dispose()
        End While

        ' The image is swapped only after every user has been processed, which marks the end of
        ' the run on screen.
        PictureBox5.Image = My.Resources.images

        ' The reader is closed before its connection. The inner reader and connection2 were
        ' already closed inside the loop.
        dr1.Close()
        connection.Close()

        ' Keeps the last status visible for five seconds before closing the form.
        wait(5)
        Me.Close()
    End Sub
End Class
