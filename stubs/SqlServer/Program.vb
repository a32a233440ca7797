' Stand-in for Microsoft SQL Server, which no registry serves here. It speaks the part of TDS 7.4
' that Mono's SqlClient uses for RunPatch (pre-login with no encryption and no MARS, login, SQL
' batches) on the loopback address, and runs each batch for real on the SQLite file
' <folder>/<database>.db, answering with the number of rows changed (no result sets).
' Start: dotnet run --project stubs/SqlServer -- <folder> [port, 1433]
Module Program
    Private Folder As String

    ' VERSION, ENCRYPTION (2: not supported), INSTOPT and MARS (0) options, then their data.
    Private ReadOnly PreLoginReply As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                15, 0, 7, &HD0, 0, 0, 2, 0, 0}

    Sub Main(args As String())
        Folder = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 1433))
        listener.Start()
        Do
            Call New Thread(AddressOf Serve).Start(listener.AcceptTcpClient())
        Loop
    End Sub

    ' One thread a connection; any failure ends this connection only.
    Private Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim s = client.GetStream()
            Do
                Dim type As Byte
                Dim msg = ReadMessage(s, type)
                Dim reply As New MemoryStream()
                Dim w As New BinaryWriter(reply)
                Select Case type
                    Case &H12 : w.Write(PreLoginReply)
                    Case &H10 : db = Login(msg, w)
                    Case &H1 : Batch(msg, db, w)
                    Case Else : Continue Do
                End Select
                Send(s, reply.ToArray())
            Loop
        Catch ex As Exception
        Finally
            db?.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' A message may span packets; bit 0x01 of the status byte marks its last one.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            s.ReadExactly(header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(data)
            body.Write(data)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    ' A reply goes out as one tabular result packet; the few tokens sent here stay far below 4096 bytes.
    Private Sub Send(s As Stream, data As Byte())
        Dim packet(data.Length + 7) As Byte
        packet(0) = 4
        packet(1) = 1
        packet(2) = (data.Length + 8) >> 8
        packet(3) = (data.Length + 8) And 255
        packet(6) = 1
        data.CopyTo(packet, 8)
        s.Write(packet)
    End Sub

    ' Opens <folder>/<database>.db, which must already exist, and acknowledges the login.
    Private Function Login(msg As Byte(), w As BinaryWriter) As SqliteConnection
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Dim db As New SqliteConnection(New SqliteConnectionStringBuilder With {
            .DataSource = Path.Combine(Folder, name & ".db"), .Mode = SqliteOpenMode.ReadWrite}.ToString())
        Try
            db.Open()
        Catch ex As SqliteException
            ErrorToken(w, 4060, "Cannot open database """ & name & """ requested by the login. " & ex.Message)
            Return Nothing
        End Try
        Token(w, &HAD, Sub(b)
                           b.Write(CByte(1))
                           b.Write(New Byte() {&H74, 0, 0, 4})
                           Text(b, "SqlServer stand-in", False)
                           b.Write(New Byte() {15, 0, 0, 0})
                       End Sub)
        Done(w, 0, 0)
        Return db
    End Function

    ' Runs the SQL after ALL_HEADERS and answers with the number of rows it changed.
    Private Sub Batch(msg As Byte(), db As SqliteConnection, w As BinaryWriter)
        Dim skip = BitConverter.ToInt32(msg, 0)
        Try
            Using cmd As New SqliteCommand(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), db)
                Done(w, &H10, cmd.ExecuteNonQuery())
            End Using
        Catch ex As Exception
            ErrorToken(w, 50000, ex.Message)
        End Try
    End Sub

    Private Sub Token(w As BinaryWriter, type As Byte, fill As Action(Of BinaryWriter))
        Dim body As New MemoryStream()
        fill(New BinaryWriter(body))
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, number As Integer, message As String)
        Token(w, &HAA, Sub(b)
                           b.Write(number)
                           b.Write(CByte(1))
                           b.Write(CByte(16))
                           Text(b, message, True)
                           Text(b, "SqlServer", False)
                           Text(b, "", False)
                           b.Write(0)
                       End Sub)
        Done(w, 2, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, status As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ' B_VARCHAR (a byte of length) or US_VARCHAR (two bytes of length), in characters, then UTF-16.
    Private Sub Text(w As BinaryWriter, value As String, wide As Boolean)
        If wide Then w.Write(CUShort(value.Length)) Else w.Write(CByte(value.Length))
        w.Write(Encoding.Unicode.GetBytes(value))
    End Sub
End Module
