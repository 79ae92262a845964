' Stand-in for the SQL Server db.example (database SmsDb). It speaks the part of TDS 7.4 that
' Mono's SqlClient uses: PRELOGIN (answered with no encryption), LOGIN7 (any login) and RPC
' sp_executesql with NVARCHAR parameters. Each statement runs on the SQLite file smsdb.db, its
' parameters passed on as parameters, and every column comes back as NVARCHAR.
Module SqlServer
    Sub Session(s As NetworkStream, db As String)
        Do
            Dim type As Byte, message = ReadMessage(s, type)
            Dim o As New MemoryStream, w As New BinaryWriter(o)
            Select Case type
                Case &H12 ' PRELOGIN: VERSION at offset 11, ENCRYPTION = 2 (not supported) at 17
                    w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                Case &H10 ' LOGIN7: the collation Latin1 (ENVCHANGE; LCID 0x409, sort 52), then LOGINACK for TDS 7.4
                    w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                    Dim name = Encoding.Unicode.GetBytes("SmsDb")
                    w.Write(CByte(&HAD))
                    w.Write(CShort(10 + name.Length))
                    w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                    w.Write(name)
                    w.Write(New Byte() {16, 0, 0, 0})
                    Done(w, 0, 0)
                Case 3 ' RPC
                    Try
                        Execute(message, db, w)
                    Catch ex As Exception
                        o.SetLength(0)
                        Dim text = Encoding.Unicode.GetBytes(ex.Message)
                        w.Write(CByte(&HAA)) ' ERROR: number, state, class 16, message, no server, procedure or line
                        w.Write(CShort(14 + text.Length))
                        w.Write(50000)
                        w.Write(New Byte() {1, 16})
                        w.Write(CShort(text.Length \ 2))
                        w.Write(text)
                        w.Write(New Byte(5) {})
                        Done(w, 2, 0)
                    End Try
            End Select
            Dim body = o.ToArray(), at = 0, id = 1
            Do
                Dim n = Math.Min(body.Length - at, 4088), last = at + n = body.Length
                s.Write(New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id), 0})
                s.Write(body, at, n)
                at += n
                id += 1
                If last Then Exit Do
            Loop
        Loop
    End Sub

    Function ReadMessage(s As NetworkStream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            s.ReadExactly(header)
            type = header(0)
            Dim part(CInt(header(2)) * 256 + header(3) - 9) As Byte
            s.ReadExactly(part)
            message.Write(part)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Execute(message As Byte(), db As String, w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim procedure = r.ReadUInt16()
        r.ReadBytes(If(procedure = &HFFFF, 2, procedure * 2)) ' the id of sp_executesql, or a name
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, String))
        While r.BaseStream.Position < message.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status
            If r.ReadByte() <> &HE7 Then Throw New NotSupportedException("Only NVARCHAR parameters are supported")
            Dim max = r.ReadUInt16()
            r.ReadBytes(5) ' collation
            values.Add(New KeyValuePair(Of String, String)(name, ReadValue(r, max)))
        End While
        Using cn As New SqliteConnection("Data Source=" & db), cmd = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = values(0).Value ' then the declaration of the parameters, then their values
            For Each p In values.Skip(2)
                cmd.Parameters.AddWithValue(p.Key, If(CObj(p.Value), DBNull.Value))
            Next
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount = 0 Then
                    Done(w, &H10, rd.RecordsAffected)
                    Return
                End If
                w.Write(CByte(&H81)) ' COLMETADATA
                w.Write(CShort(rd.FieldCount))
                For i = 0 To rd.FieldCount - 1
                    Dim name = Encoding.Unicode.GetBytes(rd.GetName(i)) ' user type, nullable, NVARCHAR(4000) in Latin1, name
                    w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(name.Length \ 2)})
                    w.Write(name)
                Next
                Dim rows = 0
                While rd.Read()
                    w.Write(CByte(&HD1)) ' ROW
                    For i = 0 To rd.FieldCount - 1
                        Dim value = If(rd.IsDBNull(i), Nothing, Encoding.Unicode.GetBytes(rd.GetValue(i).ToString()))
                        w.Write(If(value Is Nothing, &HFFFFUS, CUShort(value.Length)))
                        If value IsNot Nothing Then w.Write(value)
                    Next
                    rows += 1
                End While
                Done(w, &H10, rows)
            End Using
        End Using
    End Sub

    ' An NVARCHAR value: a length and the text, or in chunks when the type is nvarchar(max).
    Function ReadValue(r As BinaryReader, max As Integer) As String
        If max <> &HFFFF Then
            Dim n = r.ReadUInt16()
            Return If(n = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(n)))
        End If
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim text As New MemoryStream
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(r.ReadBytes(n))
        Loop
    End Function

    Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub
End Module
