' One test a job of shared/JOBS.md: each writes waDet.txt beside WAUpload.exe, runs start.sh as the
' README's start does, and judges the run by what reached the stand-ins, not by the exit status.
Public Class JobTests
    ''' <summary>
    ''' AppContext.BaseDirectory ends in a separator, so the four '..' steps climb four folders from
    ''' the test output to the folder that holds start.sh and src.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty data folder.
    ''' Start passes that folder to start.sh as WA_DATA, and Sql and Gateway read it back.
    ''' </summary>
    ReadOnly Data As String = Directory.CreateTempSubdirectory("wa").FullName
    ReadOnly Local As String = Path.Combine(Data, "local.pdf")
    ReadOnly Uploaded As String = Path.Combine(Data, "Doc", "doc.pdf")

    Sub New()
        Sql(".read " & Path.Combine(Root, "src/schema.sql"))
        ' Both accounts share one gateway URL; the tests expect u2, marked D where u1 has S, to be
        ' refused.
        Sql("insert into userdetail values " &
            "('u1', 'S', 'http://127.0.0.1:8080/send', '', ''), ('u2', 'D', 'http://127.0.0.1:8080/send', '', '')")
        File.WriteAllBytes(Local, {37, 80, 68, 70, 0, 255})
    End Sub

    <Fact>
    Sub WithoutWaDetItEndsAndSendsNothing()
        Start(Nothing)
        Assert.Equal("", Gateway())
        Assert.False(File.Exists(Uploaded))
    End Sub

    <Fact>
    Sub TildeMessageIsRecordedUploadedAndSentThroughTheAccountsGateway()
        ' The two message lines are joined with no separator. The gateway URL shows the escaping:
        ' a space becomes %20, & becomes %26 and # becomes %23, while ~ stays as it is.
        Start(Det("u1", "doc.pdf", Local, "Tea & cake~", " #2"))
        Assert.Equal($"u1|{Date.Today:yyyy-MM-dd}|SIMA|1|9999|Tea & cake~ #2|1", Sql("select * from SENDSMS"))
        Assert.Equal(File.ReadAllBytes(Local), File.ReadAllBytes(Uploaded))
        Assert.Equal("http://127.0.0.1/send?number=9999&message=Tea%20%26%20cake~%20%232&pdflink=https://www.docs.example/doc/doc.pdf", Gateway())
    End Sub

    <Fact>
    Sub PlainMessageOfItsFirst27LinesGoesToTheCentralGatewayWithNoRow()
        ' Thirty lines, 'm1 &' to 'm30 &', go in. The expected URL holds only m1 to m27, each
        ' escaped to m{i}%20%26 and run together.
        Start(Det("u1", "doc.pdf", Local, Enumerable.Range(1, 30).Select(Function(i) "m" & i & " &").ToArray()))
        Assert.Equal("", Sql("select * from SENDSMS"))
        Assert.True(File.Exists(Uploaded))
        Assert.Equal("https://www.gateway.example/WAAutoSMS.aspx?id=u1&PWD=u1&mob=9999&msg=" &
                     String.Concat(Enumerable.Range(1, 27).Select(Function(i) "m" & i & "%20%26")) & "&filename=doc.pdf", Gateway())
    End Sub

    <Fact>
    Sub DisabledAccountGetsTheBoxAndNothingIsRecordedOrSent()
        Start(Det("u2", "doc.pdf", Local, "Hi~"), box:=True)
        Assert.Equal("", Sql("select * from SENDSMS"))
        Assert.False(File.Exists(Uploaded))
        Assert.Equal("", Gateway())
    End Sub

    <Fact>
    Sub EmptyFileNameSendsWithoutUpload()
        Start(Det("u1", "", Local, "Hi~"))
        Assert.False(Directory.Exists(Path.Combine(Data, "Doc")))
        Assert.Equal("http://127.0.0.1/send?number=9999&message=Hi~&pdflink=https://www.docs.example/doc/", Gateway())
    End Sub

    <Fact>
    Sub MissingLocalFileGetsTheErrorBoxAndNothingIsSent()
        Start(Det("u1", "doc.pdf", Path.Combine(Data, "none.pdf"), "Hello"), box:=True)
        Assert.Equal("", Gateway())
    End Sub

    ' The lines of waDet.txt: mobile, file name, local file, insid, token, user id, gateway URL, message.
    Shared Function Det(user As String, fileName As String, localFile As String, ParamArray message As String()) As String
        ' Each message element becomes a line of its own after the seven fixed lines, and all
        ' lines are joined with a bare LF.
        Return String.Join(vbLf, {"9999", fileName, localFile, "ins", "tok", user, "http://file.example/send"}.Concat(message))
    End Function

    ' Writes waDet.txt (none for Nothing), runs start.sh and, when a box must appear, presses its OK.
    Sub Start(det As String, Optional box As Boolean = False)
        Dim detFile = Path.Combine(Root, "src/bin/Debug/net48/waDet.txt")
        If det Is Nothing Then File.Delete(detFile) Else File.WriteAllText(detFile, det)
        Dim info As New ProcessStartInfo("bash", {Path.Combine(Root, "start.sh")})
        info.Environment("WA_DATA") = Data
        Using p = Process.Start(info)
            Try
                If box Then
                    ' timeout caps the --sync search, which waits until a visible window titled
                    ' WAUpload exists; an empty result means no box came up.
                    Assert.NotEqual("", Run("timeout", "60", "xdotool", "search", "--sync", "--onlyvisible", "--name", "^WAUpload$"))
                    Threading.Thread.Sleep(1000)
                    Run("xdotool", "key", "Return")
                End If
                ' WaitForExit returns false after 60 s, which fails the test. Finally then kills
                ' the whole process tree and removes waDet.txt, so the next test starts without
                ' it.
                Assert.True(p.WaitForExit(60000), "WAUpload did not end by itself")
            Finally
                If Not p.HasExited Then p.Kill(True)
                File.Delete(detFile)
            End Try
        End Using
    End Sub

    Function Gateway() As String
        Return File.ReadAllText(Path.Combine(Data, "gateway.log")).Trim()
    End Function

    Function Sql(query As String) As String
        ' sqlite3 prints each row with its columns split by |, the form the SENDSMS assertions
        ' expect.
        Return Run("sqlite3", Path.Combine(Data, "smsdb.db"), query)
    End Function

    Shared Function Run(file As String, ParamArray args As String()) As String
        Using p = Process.Start(New ProcessStartInfo(file, args) With {.RedirectStandardOutput = True})
            ' Output is read to its end before WaitForExit, so a full pipe cannot stall the child.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function
End Class
