' Stand-in for the FTP server docs.example: takes the login that Form1 gives and stores each
' upload (STOR, in passive mode) under the data folder, so ftp://docs.example/Doc/a.pdf lands at
' Doc/a.pdf there.
Module FtpServer
    Sub Session(s As NetworkStream, root As String)
        Dim r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim user = "", loggedIn = False, pasv As TcpListener = Nothing
        w.WriteLine("220 docs.example")
        Do
            Dim line = r.ReadLine()
            If line Is Nothing Then Return
            Dim cmd = line.Split(" "c)(0).ToUpperInvariant(), arg = line.Substring(cmd.Length).Trim()
            If Not loggedIn AndAlso cmd <> "USER" AndAlso cmd <> "PASS" Then
                w.WriteLine("530 log in first")
                Continue Do
            End If
            Select Case cmd
                Case "USER"
                    user = arg
                    w.WriteLine("331 password please")
                Case "PASS"
                    loggedIn = user = "ftpuser" AndAlso arg = "<FTP_PASSWORD>"
                    w.WriteLine(If(loggedIn, "230 logged in", "530 login incorrect"))
                Case "PWD"
                    w.WriteLine("257 ""/""")
                Case "PASV"
                    pasv = New TcpListener(IPAddress.Loopback, 0)
                    pasv.Start()
                    Dim port = CType(pasv.LocalEndpoint, IPEndPoint).Port
                    w.WriteLine($"227 Entering Passive Mode (127,0,0,1,{port \ 256},{port Mod 256})")
                Case "STOR"
                    Dim target = Path.Combine(root, arg.TrimStart("/"c))
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    w.WriteLine("150 send the data")
                    Using data = pasv.AcceptTcpClient(), f = File.Create(target)
                        data.GetStream().CopyTo(f)
                    End Using
                    pasv.Stop()
                    w.WriteLine("226 stored")
                Case "QUIT"
                    w.WriteLine("221 bye")
                    Return
                ' Every other command, TYPE among them, gets 200 ok here and changes nothing,
                ' whereas an FTP server acts on such a command or refuses it.
                Case Else
                    w.WriteLine("200 ok")
            End Select
        Loop
    End Sub
End Module
