' Starts the stand-ins that the program and its tests need here: SQL Server (PowerBIv2), SMTP and the sign-in service.
' Usage: Stubs.exe MAIL_FOLDER SCHEMA.sql [ROWS.sql ...]
Public Module Program
    Public Sub Start(mailFolder As String, sqlFiles As IEnumerable(Of String))
        Serve(1433, AddressOf New TdsServer(sqlFiles).Serve)
        Serve(587, AddressOf New SmtpServer(mailFolder).Serve)
        Dim token As New TokenServer()
    End Sub

    Sub Main(args As String())
        Start(args(0), args.Skip(1))
        Console.WriteLine("Stand-ins listening: SQL Server 127.0.0.1:1433, SMTP localhost:587, sign-in 127.0.0.1:8400")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Accepts connections on a loopback port and serves each on a thread of its own.
    Private Sub Serve(port As Integer, handler As Action(Of Stream))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim t As New Threading.Thread(Sub()
                                                      Try
                                                          handler(client.GetStream())
                                                      Catch ex As IOException
                                                      End Try
                                                      client.Close()
                                                  End Sub) With {.IsBackground = True}
                    t.Start()
                Loop
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub
End Module
