' Stand-in for SQL Server, which cannot be had here. It listens on 127.0.0.1 and speaks just enough TDS 7.4
' for Mono's SqlClient: prelogin without encryption, login with any user, and SQL batches, whose text runs on
' a SQLite database file. No RPC, transactions, MARS or TLS.
' Usage: mono SqlServer.exe <port> <database file> <schema file, run when the database file is new>
Module SqlServer
    Dim database As String

    Sub Main(args As String())
        database = "Data Source=" & args(1)
        If Not File.Exists(args(1)) Then Execute(File.ReadAllText(args(2)))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ' Each connection is served on its own thread. Every batch opens a fresh SQLite
            ' connection, so session state such as temporary tables and SET options does not
            ' survive between batches, unlike a SQL Server session.
            Dim thread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data As Byte() = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, THREADID, MARS off
                            Send(stream, {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                          15, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                        Case &H10 ' LOGIN7: LOGINACK for TDS 7.4, then DONE
                            Dim answer As New BinaryWriter(New MemoryStream)
                            answer.Write(New Byte() {&HAD, 16, 0, 1, &H74, 0, 0, 4, 3})
                            answer.Write(Encoding.Unicode.GetBytes("SQL"))
                            answer.Write(New Byte() {15, 0, 0, 0})
                            Done(answer, 0, 0, 0)
                            Send(stream, CType(answer.BaseStream, MemoryStream).ToArray())
                        Case &H1 ' SQLBatch: ALL_HEADERS, then the SQL text
                            Dim skip As Integer = BitConverter.ToInt32(data, 0)
                            Send(stream, Execute(Encoding.Unicode.GetString(data, skip, data.Length - skip)))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            ReadFull(stream, header)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            ReadFull(stream, payload)
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub ReadFull(stream As Stream, buffer As Byte())
        Dim count As Integer = 0
        Do While count < buffer.Length
            Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Throw New EndOfStreamException()
            count += read
        Loop
    End Sub

    ' Sends a reply as TDS packets of at most 4096 bytes.
    Sub Send(stream As Stream, body As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, body.Length - offset)
            Dim last As Boolean = offset + size = body.Length
            stream.Write({4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0}, 0, 8)
            stream.Write(body, offset, size)
            offset += size
        Loop Until offset = body.Length
    End Sub

    ' Runs the SQL on the database and returns its rows (every column as nullable nvarchar) or rows-affected
    ' count, or the error as an ERROR token.
    Function Execute(sql As String) As Byte()
        Dim result As New MemoryStream
        Dim answer As New BinaryWriter(result, Encoding.Unicode)
        Try
            Using connection As New SqliteConnection(database), command As New SqliteCommand(sql, connection)
                connection.Open()
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If reader.FieldCount = 0 Then
                        Done(answer, &H10, 0, reader.RecordsAffected)
                    Else
                        answer.Write(CByte(&H81))
                        answer.Write(CShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            answer.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            Dim name As Byte() = Encoding.Unicode.GetBytes(reader.GetName(i))
                            answer.Write(CByte(name.Length \ 2))
                            answer.Write(name)
                        Next
                        Dim rows As Integer = 0
                        ' Only the first result set is sent back, since NextResult is never
                        ' called, whereas SQL Server returns a result for each statement in a
                        ' batch.
                        Do While reader.Read()
                            answer.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    answer.Write(CShort(-1))
                                Else
                                    Dim value As Byte() = Encoding.Unicode.GetBytes(CStr(reader.GetValue(i)))
                                    answer.Write(CShort(value.Length))
                                    answer.Write(value)
                                End If
                            Next
                            rows += 1
                        Loop
                        Done(answer, &H10, &HC1, rows)
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any rows already written are discarded. Every failure goes out with the same fixed
            ' error number, whereas SQL Server reports each error with its own number.
            result.SetLength(0)
            Dim message As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            answer.Write(CByte(&HAA))
            answer.Write(CShort(15 + message.Length))
            answer.Write(50000)
            answer.Write(New Byte() {1, 16})
            answer.Write(CShort(message.Length \ 2))
            answer.Write(message)
            answer.Write(New Byte() {0, 0, 1, 0, 0, 0})
            Done(answer, 2, 0, 0)
        End Try
        Return result.ToArray()
    End Function

    Sub Done(answer As BinaryWriter, status As Short, command As Short, rows As Long)
        answer.Write(CByte(&HFD))
        answer.Write(status)
        answer.Write(command)
        answer.Write(rows)
    End Sub
End Module
