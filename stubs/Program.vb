' Starts the stand-ins for WAUpload's servers on this machine: SQL Server (SqlServer.vb) on port
' 1433 and FTP (FtpServer.vb) on port 21. The one argument is the data folder: smsdb.db, Doc/.
Module Program
    Sub Main(args As String())
        Listen(1433, Sub(s) SqlServer.Session(s, Path.Combine(args(0), "smsdb.db")))
        Listen(21, Sub(s) FtpServer.Session(s, args(0)))
    End Sub

    ' Serves each connection on the port in a thread of its own.
    Sub Listen(port As Integer, session As Action(Of NetworkStream))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim client = listener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(client, session)).Start()
                            Loop
                        End Sub).Start()
    End Sub

    Sub Serve(client As TcpClient, session As Action(Of NetworkStream))
        Try
            session(client.GetStream())
        Catch ex As EndOfStreamException ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        client.Close()
    End Sub
End Module
