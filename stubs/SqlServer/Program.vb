' Stand-in for SQL Server, which cannot run here. It listens on 127.0.0.1:<port> and speaks just the
' TDS that Mono's SqlClient sends: prelogin (no encryption), login, SQL batch and RPC sp_executesql;
' it answers with result sets of integers, dates, text, binary and NULL, or an error token.
' Every statement goes to SQLite (Mono.Data.Sqlite) on one database file; the schema file runs when
' that file is new, with the T-SQL type names SQLite lacks (VARBINARY(MAX), NVARCHAR(MAX)) mapped.
' Usage: SqlServer.exe <port> <schema.sql> <database file>
Module Program
    Private Database As String
    Private ReadOnly Gate As New Object

    Sub Main(args() As String)
        Database = args(2)
        If Not File.Exists(Database) Then
            Using conn As SqliteConnection = Open(), cmd As New SqliteCommand(Map(File.ReadAllText(args(1))), conn)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", database " & Database)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Function Open() As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & Database & ";Version=3")
        conn.Open()
        Return conn
    End Function

    Function Map(sql As String) As String
        Return Regex.Replace(sql, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
    End Function

    Sub Serve(client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), conn As SqliteConnection = Open()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = Receive(New BinaryReader(stream), type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 15.0.2000 and ENCRYPTION 2 (not supported)
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            ' The login is accepted without checking user or password, and the
                            ' database is always reported as EDOKA. SQL Server checks the
                            ' credentials and switches to the database the client asked for.
                            Token(w, &HE3, Sub(t) EnvChange(t, 1, BVarChar("EDOKA")))
                            Token(w, &HE3, Sub(t) EnvChange(t, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}))
                            Token(w, &HAD, Sub(t)
                                               t.Write(New Byte() {1, &H74, 0, 0, 4})
                                               t.Write(BVarChar("SqlServer stand-in"))
                                               t.Write(New Byte() {15, 0, 7, &HD0})
                                           End Sub)
                            Token(w, &HE3, Sub(t) EnvChange(t, 4, BVarChar("4096")))
                            Done(w, 0, 0)
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim headers As Integer = BitConverter.ToInt32(message, 0)
                            Execute(Encoding.Unicode.GetString(message, headers, message.Length - headers), New List(Of SqliteParameter), conn, w)
                        Case &H3 ' RPC: sp_executesql with the statement, its declarations, then the values
                            Dim values As New List(Of SqliteParameter)
                            Try
                                Dim r As New BinaryReader(New MemoryStream(message))
                                r.ReadBytes(r.ReadInt32() - 4)
                                ' Only sp_executesql called by procedure id is served here. A call
                                ' by procedure name is answered with an error, where SQL Server
                                ' would run that procedure.
                                If r.ReadUInt16() = &HFFFF Then r.ReadUInt16() Else Throw New NotSupportedException("only sp_executesql by id")
                                r.ReadUInt16()
                                While r.BaseStream.Position < r.BaseStream.Length
                                    Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                                    r.ReadByte()
                                    values.Add(New SqliteParameter(name, ReadValue(r)))
                                End While
                            Catch ex As Exception
                                [Error](w, ex.Message)
                                Exit Select
                            End Try
                            ' values(0) is the statement text and values(1) its parameter
                            ' declarations, so only the values after them are bound. They are
                            ' bound by name and run with SQLite's semantics, not T-SQL's.
                            Execute(values(0).Value, values.Skip(2), conn, w)
                        Case Else
                            ' Other packet types, such as an attention, get a plain DONE and are
                            ' not acted on. SQL Server acknowledges an attention with the
                            ' attention bit set in its DONE.
                            Done(w, 0, 0)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
        client.Close()
    End Sub

    Function Receive(r As BinaryReader, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header As Byte()
        Do
            header = r.ReadBytes(8)
            If header.Length < 8 Then Return Nothing
            type = header(0)
            Dim body As Byte() = r.ReadBytes(header(2) * 256 + header(3) - 8)
            message.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        Return message.ToArray()
    End Function

    Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim n As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + n = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>A parameter value of the types SqlClient sends here: INTN, BITN, NVARCHAR, VARBINARY (both also as MAX).</summary>
    Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim value(7) As Byte
                r.ReadBytes(length).CopyTo(value, 0)
                If (value(length - 1) And &H80) <> 0 Then
                    For i As Integer = length To 7 : value(i) = &HFF : Next
                End If
                Return BitConverter.ToInt64(value, 0)
            Case &HE7, &HA5
                Dim max As UShort = r.ReadUInt16()
                If type = &HE7 Then r.ReadBytes(5)
                Dim data As New MemoryStream
                If max <> &HFFFF Then
                    Dim length As UShort = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    data.Write(r.ReadBytes(length), 0, length)
                ElseIf r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then
                    Return DBNull.Value
                Else
                    Dim length As Integer = r.ReadInt32()
                    While length > 0
                        data.Write(r.ReadBytes(length), 0, length)
                        length = r.ReadInt32()
                    End While
                End If
                If type = &HA5 Then Return data.ToArray()
                Return Encoding.Unicode.GetString(data.ToArray())
            Case Else
                Throw New NotSupportedException("TDS parameter type 0x" & Hex(type))
        End Select
    End Function

    Sub Execute(sql As String, parameters As IEnumerable(Of SqliteParameter), conn As SqliteConnection, w As BinaryWriter)
        Try
            ' All connections share one lock, so statements from different clients run one at a
            ' time, where SQL Server runs them concurrently.
            SyncLock Gate
                Using cmd As New SqliteCommand(Map(sql), conn)
                    cmd.Parameters.AddRange(parameters.ToArray())
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then Result(w, reader)
                        Loop While reader.NextResult()
                        Done(w, &H10, Math.Max(reader.RecordsAffected, 0))
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            ' Every failure, including SQLite's own messages, goes out as error 50000 with class
            ' 16. SQL Server sends the specific error number and severity instead.
            [Error](w, ex.Message)
        End Try
    End Sub

    ''' <summary>COLMETADATA and ROW tokens; a column's TDS type follows its first non-NULL value.</summary>
    Sub Result(w As BinaryWriter, reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim kinds(reader.FieldCount - 1) As TypeCode
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim sample As Object = reader.GetFieldType(i)
            For Each row As Object() In rows
                If Not IsDBNull(row(i)) Then sample = row(i).GetType() : Exit For
            Next
            kinds(i) = Type.GetTypeCode(sample)
            If sample Is GetType(Byte()) Then kinds(i) = TypeCode.Object
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(i)
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64
                    kinds(i) = TypeCode.Int64
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Object
                    w.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    kinds(i) = TypeCode.String
                    w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            w.Write(BVarChar(reader.GetName(i)))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                Dim value As Object = row(i)
                If IsDBNull(value) Then
                    If kinds(i) = TypeCode.Object OrElse kinds(i) = TypeCode.String Then w.Write(&HFFFFFFFFFFFFFFFFUL) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case TypeCode.Int64
                        w.Write(CByte(8)) : w.Write(Convert.ToInt64(value))
                    Case TypeCode.DateTime
                        Dim d As DateTime = CDate(value)
                        w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim data As Byte() = If(kinds(i) = TypeCode.Object, CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value)))
                        w.Write(CULng(data.Length))
                        If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                        w.Write(0)
                End Select
            Next
        Next
        Done(w, &H11, rows.Count)
    End Sub

    Sub Done(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Sub [Error](w As BinaryWriter, message As String)
        Token(w, &HAA, Sub(t)
                           t.Write(50000) : t.Write(CByte(1)) : t.Write(CByte(16))
                           t.Write(CUShort(message.Length)) : t.Write(Encoding.Unicode.GetBytes(message))
                           t.Write(BVarChar("SqlServer")) : t.Write(BVarChar("")) : t.Write(1)
                       End Sub)
        Done(w, 2, 0)
    End Sub

    ''' <summary>A token with a USHORT length before its body.</summary>
    Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream
        body(New BinaryWriter(buffer))
        w.Write(type) : w.Write(CUShort(buffer.Length)) : w.Write(buffer.ToArray())
    End Sub

    Sub EnvChange(t As BinaryWriter, type As Byte, value As Byte())
        t.Write(type) : t.Write(value) : t.Write(CByte(0))
    End Sub

    Function BVarChar(s As String) As Byte()
        Dim data As New List(Of Byte) From {CByte(s.Length)}
        data.AddRange(Encoding.Unicode.GetBytes(s))
        Return data.ToArray()
    End Function
End Module
