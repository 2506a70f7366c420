' SQL Server stand-in, for running and testing LessonAPI on a machine without SQL Server. Not SQL Server:
' it speaks just enough TDS 7.4 (MS-TDS) for what System.Data.SqlClient sends from the handlers (PRELOGIN
' without encryption, LOGIN7, RPC calls of named procedures and of sp_executesql, SQL batches, begin, commit
' and rollback of a transaction), and hands every call to MariaDB through MySqlConnector, in a session with
' sql_mode MSSQL. It does no SQL itself.
'   SqlServer <port> <MySqlConnector connection string>
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Module Program

    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Const PacketSize = 4096
    Dim MariaDb As String

    Sub Main(args As String())
        MariaDb = args(1)
        ' Listens on the loopback address only, so unlike SQL Server it takes no connection from
        ' another machine.
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Using stream = client.GetStream(), db As New MySqlConnection(MariaDb)
                db.Open()
                Using mode As New MySqlCommand("SET sql_mode = 'MSSQL'", db)
                    mode.ExecuteNonQuery()
                End Using
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Send(stream, Answer(type, message, db))
                Loop
            End Using
        End Using
    End Sub

    Function Answer(type As Byte, message As Byte(), db As MySqlConnection) As Byte()
        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        Dim r As New BinaryReader(New MemoryStream(message))
        Select Case type
            Case &H12 ' PRELOGIN: VERSION, then ENCRYPTION = not supported
                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: the database named there is the session's
                ' Only the database name is read from LOGIN7; the user name and password are never
                ' checked, so every login succeeds, unlike SQL Server, which authenticates them.
                r.BaseStream.Position = 68
                Dim offset = r.ReadUInt16(), length = r.ReadUInt16()
                Dim database = Encoding.Unicode.GetString(message, offset, length * 2)
                If database <> "" Then db.ChangeDatabase(database)
                Login(w, db.Database)
            Case &H3 ' RPC
                r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
                Dim nameLength = r.ReadUInt16()
                Dim name = If(nameLength = &HFFFF, "", Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
                If nameLength = &HFFFF Then r.ReadUInt16() ' procedure id: 10 is sp_executesql
                r.ReadUInt16() ' option flags
                Dim names As New List(Of String), values As New List(Of Object)
                While r.BaseStream.Position < r.BaseStream.Length
                    names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
                    r.ReadByte() ' status flags
                    values.Add(ReadValue(r))
                End While
                Dim cmd As MySqlCommand
                If name = "" Then ' sp_executesql: @stmt, @params, then the values
                    cmd = New MySqlCommand(CStr(values(0)), db)
                    names.RemoveRange(0, 2)
                    values.RemoveRange(0, 2)
                Else
                    cmd = New MySqlCommand(name.Trim("["c, "]"c), db) With {.CommandType = CommandType.StoredProcedure}
                End If
                For i = 0 To names.Count - 1
                    cmd.Parameters.AddWithValue(names(i), values(i))
                Next
                If cmd.CommandType = CommandType.StoredProcedure Then AddLeftOut(cmd, db)
                Execute(w, cmd, True)
            Case &H1 ' SQL batch
                r.ReadBytes(r.ReadInt32() - 4)
                Execute(w, New MySqlCommand(Encoding.Unicode.GetString(r.ReadBytes(message.Length - CInt(r.BaseStream.Position))), db), False)
            Case &HE ' transaction manager request: 5 begin, 7 commit, 8 rollback; each answers with its ENVCHANGE
                r.ReadBytes(r.ReadInt32() - 4)
                Dim request = r.ReadUInt16()
                Using cmd As New MySqlCommand(If(request = 5, "START TRANSACTION", If(request = 7, "COMMIT", "ROLLBACK")), db)
                    cmd.ExecuteNonQuery()
                End Using
                ' Every begin reports the same descriptor, 1, where SQL Server gives each
                ' transaction its own.
                Token(w, &HE3, Sub(b)
                                   b.Write(CByte(If(request = 5, 8, If(request = 7, 10, 9))))
                                   If request <> 5 Then b.Write(CByte(0)) ' no new value
                                   b.Write(CByte(8))
                                   b.Write(1L) ' the transaction's descriptor
                                   If request = 5 Then b.Write(CByte(0)) ' no old value
                               End Sub)
                Done(w, &HFD, 0, 0)
            Case Else ' attention
                Done(w, &HFD, &H20, 0)
        End Select
        Return reply.ToArray()
    End Function

    ' MariaDB's procedures have no parameter defaults: one that the caller leaves out is NULL.
    Sub AddLeftOut(cmd As MySqlCommand, db As MySqlConnection)
        Using declared As New MySqlCommand("SELECT PARAMETER_NAME FROM information_schema.PARAMETERS " &
                                           "WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name", db)
            declared.Parameters.AddWithValue("@name", cmd.CommandText)
            Using reader = declared.ExecuteReader()
                While reader.Read()
                    If Not cmd.Parameters.Contains("@" & reader.GetString(0)) Then cmd.Parameters.AddWithValue("@" & reader.GetString(0), DBNull.Value)
                End While
            End Using
        End Using
    End Sub

    ' One message from the client, its packets joined; Nothing when the client has gone.
    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim read = 0
        While read < buffer.Length
            Dim n = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ' The reply as tabular-result packets.
    Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0, id = 1
        Do
            Dim length = Math.Min(PacketSize - 8, reply.Length - offset)
            Dim last = offset + length = reply.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((length + 8) \ 256), CByte((length + 8) Mod 256), 0, 0, CByte(id Mod 256), 0}, 0, 8)
            stream.Write(reply, offset, length)
            offset += length
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Sub Login(w As BinaryWriter, database As String)
        Token(w, &HAD, Sub(b)
                           b.Write(CByte(1))
                           b.Write(New Byte() {&H74, 0, 0, 4})
                           BVarChar(b, "LessonAPI SQL Server stand-in")
                           b.Write(New Byte() {15, 0, 0, 0})
                       End Sub)
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(1))
                           BVarChar(b, database)
                           BVarChar(b, "")
                       End Sub)
        ' The packet size is fixed at 4096 whatever LOGIN7 asked for, where SQL Server grants the
        ' size the client requests.
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(4))
                           BVarChar(b, CStr(PacketSize))
                           BVarChar(b, CStr(PacketSize))
                       End Sub)
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(7))
                           b.Write(CByte(Collation.Length))
                           b.Write(Collation)
                           b.Write(CByte(0))
                       End Sub)
        Done(w, &HFD, 0, 0)
    End Sub

    ' Runs the command on MariaDB and writes its result sets, or its error, as TDS tokens.
    Sub Execute(w As BinaryWriter, cmd As MySqlCommand, rpc As Boolean)
        Try
            Using reader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim types = WriteColumns(w, reader)
                        Dim count = 0
                        While reader.Read()
                            w.Write(CByte(&HD1))
                            For i = 0 To types.Length - 1
                                WriteValue(w, types(i), reader.GetValue(i))
                            Next
                            count += 1
                        End While
                        Done(w, If(rpc, &HFF, &HFD), &H11, count)
                    End If
                Loop While reader.NextResult()
                Done(w, If(rpc, &HFE, &HFD), &H10, Math.Max(0, reader.RecordsAffected))
            End Using
        Catch ex As MySqlException
            Token(w, &HAA, Sub(b)
                               b.Write(ex.Number)
                               b.Write(CByte(1))
                               b.Write(CByte(16))
                               b.Write(CUShort(ex.Message.Length))
                               b.Write(Encoding.Unicode.GetBytes(ex.Message))
                               BVarChar(b, "")
                               BVarChar(b, "")
                               b.Write(0)
                           End Sub)
            Done(w, If(rpc, &HFE, &HFD), &H2, 0)
        End Try
    End Sub

    ' COLMETADATA; each column's TDS type: NVARCHAR(MAX) for text, INTN, or DATETIMN.
    Function WriteColumns(w As BinaryWriter, reader As MySqlDataReader) As Byte()
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(types.Length))
        For i = 0 To types.Length - 1
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    types(i) = 4
                    w.Write(New Byte() {&H26, 4})
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    types(i) = 8
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.DateTime
                    types(i) = &H6F
                    w.Write(New Byte() {&H6F, 8})
                ' Decimals, floats, bits and every other type go out as NVARCHAR(MAX) text, where
                ' SQL Server would send each in its own TDS type.
                Case Else
                    types(i) = &HE7
                    w.Write(CByte(&HE7))
                    w.Write(UShort.MaxValue)
                    w.Write(Collation)
            End Select
            BVarChar(w, reader.GetName(i))
        Next
        Return types
    End Function

    Sub WriteValue(w As BinaryWriter, type As Byte, value As Object)
        If IsDBNull(value) Then
            If type = &HE7 Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
        ElseIf type = &HE7 Then ' PLP: total length, one chunk, terminator
            Dim data = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            w.Write(CULng(data.Length))
            If data.Length > 0 Then
                w.Write(data.Length)
                w.Write(data)
            End If
            w.Write(0)
        ElseIf type = &H6F Then ' days since 1900-01-01, three-hundredths of a second
            Dim d = CDate(value)
            w.Write(CByte(8))
            w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 3 / 10)))
        Else
            w.Write(type)
            If type = 4 Then w.Write(Convert.ToInt32(value)) Else w.Write(Convert.ToInt64(value))
        End If
    End Sub

    ' A parameter's TYPE_INFO and value, as the types that SqlClient sends them.
    Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                If max = UShort.MaxValue Then Return ReadPlp(r)
                Dim length = r.ReadUInt16()
                Return If(length = UShort.MaxValue, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(length)))
            Case &H26, &H68, &H6D, &H6F, &H6A, &H6C ' INTN, BITN, FLTN, DATETIMN, DECIMALN, NUMERICN
                r.ReadByte() ' max length
                Dim scale = 0
                If type = &H6A OrElse type = &H6C Then
                    r.ReadByte() ' precision
                    scale = r.ReadByte()
                End If
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(data.Length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10 / 3)
                    Case &H26
                        Dim whole As Long = 0
                        For i = data.Length - 1 To 0 Step -1
                            whole = whole * 256 + data(i)
                        Next
                        If data.Length < 8 AndAlso data(data.Length - 1) >= 128 Then whole -= 1L << (8 * data.Length)
                        Return whole
                    Case Else ' sign byte, then the magnitude, scaled
                        Dim magnitude As Decimal = 0
                        For i = data.Length - 1 To 1 Step -1
                            magnitude = magnitude * 256 + data(i)
                        Next
                        magnitude /= CDec(10 ^ scale)
                        Return If(data(0) = 1, magnitude, -magnitude)
                End Select
            Case Else
                ' Any other parameter type, such as binary, varchar or uniqueidentifier, is
                ' refused here, while SQL Server accepts them.
                Throw New NotSupportedException("TDS type " & type)
        End Select
    End Function

    Function ReadPlp(r As BinaryReader) As Object
        If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim text As New MemoryStream()
        Dim chunk = r.ReadUInt32()
        While chunk > 0
            text.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
            chunk = r.ReadUInt32()
        End While
        Return Encoding.Unicode.GetString(text.ToArray())
    End Function

    Sub Token(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim data As New MemoryStream()
        body(New BinaryWriter(data))
        w.Write(token)
        w.Write(CUShort(data.Length))
        w.Write(data.ToArray())
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
