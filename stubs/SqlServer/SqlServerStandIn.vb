' A stand-in for SQL Server, for machines where SQL Server can't run: not SQL Server.
' It listens on 127.0.0.1:1433, speaks just the part of the TDS protocol that System.Data.SqlClient
' uses with EmployeesTableAdapter, and hands every statement on to one shared in-memory SQLite
' database (Microsoft.Data.Sqlite), translating only what SQLite doesn't read of the T-SQL.
Public Module SqlServerStandIn
    Private ReadOnly Database As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public Sub Main(args As String())
        Start(args(0))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433; Ctrl+C stops it.")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Runs the schema script, then serves each connection on its own thread.
    Public Sub Start(schemaPath As String)
        Database.Open()
        Using command = Database.CreateCommand()
            command.CommandText = Translate(File.ReadAllText(schemaPath))
            command.ExecuteNonQuery()
        End Using
        ' The address and port are fixed, and every connection shares one in-memory SQLite
        ' database whose data is gone when the process ends, unlike SQL Server, which keeps it.
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Dim acceptor As New Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
                Loop
            End Sub) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Function Translate(sql As String) As String
        ' Only these three rewrites are made; any other T-SQL goes to SQLite as it stands and
        ' gives an SQLite error if SQLite can't read it, where SQL Server would run it.
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SCOPE_IDENTITY\(\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+(NOT\s+NULL\s+)?PRIMARY\s+KEY",
                             "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
    End Function

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Try
                        Respond(reply, type, New BinaryReader(New MemoryStream(message)))
                    Catch ex As Exception
                        reply = New BinaryWriter(New MemoryStream())
                        ' Every failure, whether from SQLite or from an unsupported request, goes
                        ' back as one error token with the same fixed error number, unlike SQL
                        ' Server, whose errors carry their own numbers.
                        WriteToken(reply, &HAA, Sub(body)
                                                    body.Write(50000)
                                                    body.Write(New Byte() {1, 16})
                                                    body.Write(CUShort(ex.Message.Length))
                                                    body.Write(Encoding.Unicode.GetBytes(ex.Message))
                                                    body.Write(New Byte() {0, 0})
                                                    body.Write(1)
                                                End Sub)
                        WriteDone(reply, 2, 0, 0)
                    End Try
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reassembles a message from its packets, up to the one with the end-of-message bit.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0
        Dim last As Boolean
        Do
            Dim size = Math.Min(4088, reply.Length - offset)
            last = offset + size = reply.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, 1, 0})
            stream.Write(reply, offset, size)
            offset += size
        Loop Until last
    End Sub

    Private Sub Respond(reply As BinaryWriter, type As Byte, request As BinaryReader)
        Select Case type
            Case &H12 ' PRELOGIN: encryption not supported
                reply.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
            Case &H10 ' LOGIN7: any login is accepted
                WriteToken(reply, &HE3, Sub(body)
                                            body.Write(New Byte() {7, 5})
                                            body.Write(Collation)
                                            body.Write(CByte(0))
                                        End Sub)
                WriteToken(reply, &HAD, Sub(body)
                                            body.Write(New Byte() {1, &H74, 0, 0, 4, 0, 16, 0, 0, 0})
                                        End Sub)
                WriteDone(reply, 0, 0, 0)
            Case &H1 ' SQL batch
                request.ReadBytes(request.ReadInt32() - 4)
                Execute(reply, Encoding.Unicode.GetString(request.ReadBytes(CInt(request.BaseStream.Length))), New List(Of SqliteParameter))
            Case &H3 ' RPC sp_executesql: the statement, the declarations, then the parameters
                ' The procedure name or id is skipped unread, so every RPC is run as sp_executesql
                ' with its first parameter as the statement, unlike SQL Server, which runs the
                ' procedure the request names.
                request.ReadBytes(request.ReadInt32() - 4 + 6)
                Dim parameters As New List(Of SqliteParameter)
                Do While request.BaseStream.Position < request.BaseStream.Length
                    Dim name = Encoding.Unicode.GetString(request.ReadBytes(request.ReadByte() * 2))
                    request.ReadByte()
                    parameters.Add(New SqliteParameter(name, ReadValue(request)))
                Loop
                Execute(reply, parameters(0).Value, parameters.Skip(2))
            Case Else
                Throw New NotSupportedException("TDS message type " & type)
        End Select
    End Sub

    Private Function ReadValue(request As BinaryReader) As Object
        Dim type = request.ReadByte()
        Dim data As Byte()
        Select Case type
            Case &H26 ' int
                request.ReadByte()
                If request.ReadByte() = 0 Then Return DBNull.Value
                Return request.ReadInt32()
            Case &H22 ' image
                request.ReadInt32()
                Dim length = request.ReadInt32()
                data = If(length = -1, Nothing, request.ReadBytes(length))
            Case &HE7, &HA5 ' nvarchar, varbinary
                Dim maximum = request.ReadUInt16()
                If type = &HE7 Then request.ReadBytes(5)
                If maximum = &HFFFF Then
                    data = ReadPlp(request)
                Else
                    Dim length = request.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, request.ReadBytes(length))
                End If
            ' Only int, image, nvarchar and varbinary parameters are read; any other type fails
            ' the whole request, where SQL Server accepts it.
            Case Else
                Throw New NotSupportedException("TDS parameter type " & type)
        End Select
        If data Is Nothing Then Return DBNull.Value
        If type = &HE7 Then Return Encoding.Unicode.GetString(data)
        Return data
    End Function

    Private Function ReadPlp(request As BinaryReader) As Byte()
        If request.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Dim length = request.ReadInt32()
        Do While length > 0
            data.Write(request.ReadBytes(length))
            length = request.ReadInt32()
        Loop
        Return data.ToArray()
    End Function

    ' Runs the whole text under one lock; each result set is sent with its rows, and the rows that
    ' INSERT, UPDATE and DELETE affected go in a DONE of their own.
    Private Sub Execute(reply As BinaryWriter, sql As String, parameters As IEnumerable(Of SqliteParameter))
        ' One lock serves all connections, so statements from different connections never run at
        ' the same time, unlike on SQL Server.
        SyncLock Database
            Using command = Database.CreateCommand()
                command.CommandText = Translate(sql)
                command.Parameters.AddRange(parameters)
                Using reader = command.ExecuteReader()
                    Dim counted = -1
                    Do
                        counted = WriteCount(reply, reader.RecordsAffected, counted)
                        If reader.FieldCount > 0 Then WriteResult(reply, reader)
                    Loop While reader.NextResult()
                    WriteCount(reply, reader.RecordsAffected, counted)
                End Using
            End Using
        End SyncLock
        WriteDone(reply, 0, 0, 0)
    End Sub

    Private Function WriteCount(reply As BinaryWriter, affected As Integer, counted As Integer) As Integer
        If affected <> counted Then WriteDone(reply, &H11, 0, affected - Math.Max(counted, 0))
        Return affected
    End Function

    ' Columns go as int, nvarchar(max) or varbinary(max), after the table's declared types.
    Private Sub WriteResult(reply As BinaryWriter, reader As SqliteDataReader)
        Dim types(reader.FieldCount - 1) As Byte
        reply.Write(CByte(&H81))
        reply.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim declared = reader.GetDataTypeName(i).ToUpperInvariant()
            types(i) = If(declared.Contains("INT"), &H26, If(declared.Contains("CHAR") OrElse declared.Contains("TEXT"), &HE7, &HA5))
            reply.Write(0)
            reply.Write(CUShort(1))
            reply.Write(types(i))
            If types(i) = &H26 Then
                reply.Write(CByte(4))
            Else
                reply.Write(UShort.MaxValue)
                If types(i) = &HE7 Then reply.Write(Collation)
            End If
            reply.Write(CByte(reader.GetName(i).Length))
            reply.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
        Next
        Dim rows = 0
        Do While reader.Read()
            reply.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    If types(i) = &H26 Then reply.Write(CByte(0)) Else reply.Write(ULong.MaxValue)
                ElseIf types(i) = &H26 Then
                    reply.Write(CByte(4))
                    reply.Write(reader.GetInt32(i))
                Else
                    WritePlp(reply, If(types(i) = &HE7, Encoding.Unicode.GetBytes(reader.GetString(i)), reader.GetFieldValue(Of Byte())(i)))
                End If
            Next
            rows += 1
        Loop
        WriteDone(reply, &H11, &HC1, rows)
    End Sub

    Private Sub WritePlp(reply As BinaryWriter, data As Byte())
        reply.Write(CULng(data.Length))
        If data.Length > 0 Then
            reply.Write(data.Length)
            reply.Write(data)
        End If
        reply.Write(0)
    End Sub

    Private Sub WriteToken(reply As BinaryWriter, token As Byte, writeBody As Action(Of BinaryWriter))
        Dim body As New MemoryStream()
        writeBody(New BinaryWriter(body))
        reply.Write(token)
        reply.Write(CUShort(body.Length))
        reply.Write(body.ToArray())
    End Sub

    Private Sub WriteDone(reply As BinaryWriter, status As UShort, command As UShort, count As Long)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(command)
        reply.Write(count)
    End Sub
End Module
