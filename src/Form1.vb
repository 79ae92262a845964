' Reads a send request from waDet.txt in the program folder when the form is activated, then sends
' one message and exits. The Activated handler fills the form's fields from the file and calls the
' button handler directly. That handler checks the user in userdetail, may log the message, may
' upload an attachment by FTP, and finally issues a GET to a gateway URL. The fields are the only
' state shared by the two handlers, so the file must be read before the send runs. Every path
' through the send ends the process with End, whether it succeeds or fails.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Public Class Form1
    ''' <summary>
    ''' Fields filled line by line from waDet.txt in Form1_Activated; Button1_Click may then
    ''' overwrite waurl, insid and Token from the userdetail row.
    ''' </summary>
    Dim MobileNo As String
    Dim msgdet As String
    Dim FileName As String
    Dim FilePath As String
    Dim insid As String
    Dim Token As String
    Dim Wapuserid As String
    Dim waurl As String
    ''' <summary>
    ''' Runs the whole send once with the fields already loaded. Form1_Activated calls it with
    ''' Nothing arguments, so it uses neither sender nor e.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            trayIcon.ShowBalloonTip(30, "Info", "Whatsapp Messge Processing", ToolTipIcon.Info)
            Dim request As HttpWebRequest
            Dim response As HttpWebResponse = Nothing

            Dim reader As StreamReader
            Dim address As String
            Dim data As String
            Dim streamResponse As Stream

            Dim cn As SqlConnection
            Dim cmd As SqlCommand
            Dim tab1 As New DataTable
            Dim da As SqlDataAdapter
            Dim str As String
            Dim constr As String
            constr = "Persist Security Info = False;Data Source =db.example;Initial Catalog =SmsDb;user id =<DB_USER>;password=<DB_PASSWORD>;"
            cn = New SqlConnection(constr)
            cn.Open()

            ' Rows with Sendtype 'D' are excluded, so such a user counts as not found below. A
            ' Nothing Wapuserid is sent as an empty string.
            str = "Select * from userdetail where userid = @userid and Sendtype <> 'D'"
            da = New SqlDataAdapter(str, cn)
            da.SelectCommand.Parameters.AddWithValue("@userid", If(Wapuserid, ""))
            da.Fill(tab1)

            ' A "~" in the message selects the account's own gateway. Only then, and only for an
            ' account that the check above found, is the message recorded in SENDSMS.
            If InStr(Me.msgdet, "~") <> 0 And tab1.Rows.Count <> 0 Then
                str = "Insert into SENDSMS(userid,senddate,simno,CREDIT,MobileNo,MsgDet,delstatus) values ("
                str = str & "@userid"
                ' The date is written as a literal in yyyy-MM-dd form, and the simno, CREDIT and
                ' delstatus columns get fixed values.
                str = str & ",'" & Format(Today, "yyyy-MM-dd") & "'"
                str = str & ",'" & "SIMA" & "'"
                str = str & ",'" & "1" & "'"
                str = str & ",@mobileno"
                str = str & ",@msgdet"
                str = str & "," & 1
                str = str & ")"
                cmd = New SqlCommand(str, cn)
                cmd.Parameters.AddWithValue("@userid", If(Wapuserid, ""))
                cmd.Parameters.AddWithValue("@mobileno", If(MobileNo, ""))
                cmd.Parameters.AddWithValue("@msgdet", If(msgdet, ""))
                cmd.ExecuteNonQuery()
            End If
            ' Closed before the user check, since the unknown-user branch ends the process at
            ' once.
            cn.Close()

            If tab1.Rows.Count = 0 Then
                MsgBox("Invalid User" & vbNewLine & " Kindly Activate user")
                End
            Else
                ' Only the first matching row is used. waurl from the file is always replaced,
                ' while WINSID and WATokenNo replace the file's values only when non-empty.
                Me.waurl = tab1.Rows(0)!waurl.ToString
                If tab1.Rows(0)!WINSID.ToString() <> "" Then
                    insid = tab1.Rows(0)!WINSID.ToString()
                End If
                If tab1.Rows(0)!WATokenNo.ToString() <> "" Then
                    Token = tab1.Rows(0)!WaTokenNo.ToString
                End If
            End If
            ' An attachment is uploaded only when a file name was given. The local file at
            ' FilePath is stored on the server under FileName, so the two names can differ.
            If Me.FileName <> "" Then
                Dim reqFTP = DirectCast(WebRequest.Create("ftp://docs.example/Doc/" + Me.FileName), FtpWebRequest)
                reqFTP.Credentials = New NetworkCredential("ftpuser", "<FTP_PASSWORD>")
                reqFTP.Method = WebRequestMethods.Ftp.UploadFile
                Dim b() As Byte = File.ReadAllBytes(FilePath)
                Dim s As Stream = reqFTP.GetRequestStream()
                s.Write(b, 0, b.Length)
                s.Close()
                s.Dispose()
            End If
            ' The "~" test picks the route again: the account's own waurl with a pdf link built
            ' from FileName, or the fixed gateway with Wapuserid as both id and PWD. Only the
            ' message text is escaped; the number and file name go in as they stand.
            If InStr(Me.msgdet, "~") <> 0 Then
                address = Me.waurl & "?number=" & MobileNo & "&message=" & Uri.EscapeDataString(msgdet) & "&pdflink=" & "https://www.docs.example/doc/" & Me.FileName
            Else
                address = "https://www.gateway.example/WAAutoSMS.aspx?id=" & Me.Wapuserid & "&PWD=" & Me.Wapuserid & "&mob=" & MobileNo & "&msg=" & Uri.EscapeDataString(Me.msgdet) & "&filename=" & Me.FileName
            End If

            request = DirectCast(WebRequest.Create(address), HttpWebRequest)
            ' Set on the process-wide ServicePointManager before GetResponse, which is where the
            ' connection is opened.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            request.Method = "GET"
            response = CType(request.GetResponse, HttpWebResponse)
            streamResponse = response.GetResponseStream
            reader = New StreamReader(streamResponse)
            ' An HTTP error status makes GetResponse throw, so reaching this line means the
            ' gateway answered with success.
            data = reader.ReadToEnd()
            trayIcon.ShowBalloonTip(30, "Info", "Whatsapp Messge Sending Successfully", ToolTipIcon.Info)
            End
        Catch ex As Exception
            MsgBox(ex.Message)
            End
        End Try
     
    End Sub

    ''' <summary>
    ''' Fires on activation. Because Button1_Click always ends the process, the send runs once
    ''' unless reading the file throws first.
    ''' </summary>
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            Dim s As String
            ' Dir returns an empty string when the file is absent, and the program then quits
            ' without a message.
            s = Dir(Application.StartupPath & "\" & "waDet.txt")
            If s = "" Then End
            Dim oread As System.IO.StreamReader
            Dim fs As FileStream
            fs = New FileStream(Application.StartupPath & "\" & "waDet.txt", FileMode.Open)
            oread = New System.IO.StreamReader(fs)
            oread.BaseStream.Seek(0, SeekOrigin.Begin)
            ' Lines are positional: mobile number, file name, local path, insid, Token, Wapuserid
            ' and waurl, then the message text.
            Me.MobileNo = oread.ReadLine
            Me.FileName = oread.ReadLine
            Me.FilePath = oread.ReadLine
            Me.insid = oread.ReadLine
            Me.Token = oread.ReadLine
            Me.Wapuserid = oread.ReadLine
            Me.waurl = oread.ReadLine
            ' The message is the next 27 lines joined with no separator, so line breaks in the
            ' file are lost. A read past the end gives Nothing, which adds as empty.
            Me.msgdet = oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            Me.msgdet = Me.msgdet + oread.ReadLine
            ' Called directly so the send starts without a click.
            Button1_Click(Nothing, Nothing)
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
