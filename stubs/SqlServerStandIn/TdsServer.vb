' A STAND-IN FOR SQL SERVER, for the tests and the example only: SQL Server cannot be had here.
' It speaks just enough TDS 7.4 on 127.0.0.1 for System.Data.SqlClient to log in, send SQL batches
' and sp_executesql calls, and read what comes back. Every statement is handed to SQLite
' (Mono.Data.Sqlite) as it is; result sets, affected-row counts and SQLite's error messages go back
' to the client. Logins are not checked and nothing is encrypted.
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class TdsServer

    ''' <summary>
    ''' Replies always go out in packets of 4096 bytes, and the login reply reports 4096 as both the
    ''' new and the old size. The packet size a client asks for at login is ignored, whereas SQL
    ''' Server adopts it.
    ''' </summary>
    Private Const PacketSize As Integer = 4096
    Private Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    Private Const TokenDone As Byte = &HFD, TokenDoneInProc As Byte = &HFF, TokenDoneProc As Byte = &HFE
    Private Const SelectCommand As Short = &HC1
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Enum ColumnKind
        Int
        BigInt
        Bit
        Float
        DateTime
        [Decimal]
        Text
    End Enum

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _database As SqliteConnection
    ' One SQLite connection serves every client, one statement batch at a time.
    Private ReadOnly _gate As New Object()

    Public ReadOnly Property Port As Integer

    ''' <summary>
    ''' Opens the SQLite database (a file, or ":memory:") and listens on 127.0.0.1 at port (0 takes
    ''' a free one, see Port).
    ''' </summary>
    Public Sub New(port As Integer, databasePath As String)
        _database = New SqliteConnection("Data Source=" & databasePath)
        _database.Open()
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Me.Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim acceptThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Private Sub AcceptClients()
        Do
            Dim client = _listener.AcceptTcpClient()
            Dim clientThread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            clientThread.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim packetType As Byte
                    Dim message = ReadMessage(stream, packetType)
                    If message Is Nothing Then Exit Do
                    ' Only these five packet types get an answer. Any other request, such as a
                    ' transaction manager request, is read and left unanswered, whereas SQL Server
                    ' replies to each one.
                    Select Case packetType
                        Case &H12 : Send(stream, PreLoginReply())
                        Case &H10 : Send(stream, LoginReply(message))
                        Case &H1 : Send(stream, RunBatch(message))
                        Case &H3 : Send(stream, RunProcedureCall(message))
                        ' An attention is read only after the running batch has finished and been
                        ' answered, so it cancels nothing. SQL Server stops the batch in progress.
                        Case &H6 : Send(stream, Token(Sub(w) WriteDone(w, TokenDone, DoneAttention, 0, 0)))
                    End Select
                Loop
            Catch ex As Exception
                ' The client went away, or sent what the stand-in cannot read.
            End Try
        End Using
    End Sub

#Region " Packets "

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end-of-message; Nothing at the end
    ''' of the stream.
    ''' </summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            packetType = header(0)
            Dim body = ReadExactly(stream, (header(2) * 256 + header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset = 0
        While offset < count
            Dim read = stream.Read(buffer, offset, count - offset)
            If read = 0 Then Return Nothing
            offset += read
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most PacketSize bytes.
    ''' </summary>
    Private Shared Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim length = Math.Min(PacketSize - 8, reply.Length - offset)
            Dim last = offset + length = reply.Length
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(reply, offset, length)
            offset += length
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function Token(write As Action(Of BinaryWriter)) As Byte()
        Using buffer As New MemoryStream(), writer As New BinaryWriter(buffer)
            write(writer)
            writer.Flush()
            Return buffer.ToArray()
        End Using
    End Function

#End Region

#Region " Log in "

    ''' <summary>
    ''' Version 16.0, encryption not supported (so the client sends everything in clear), no
    ''' instance name, MARS off.
    ''' </summary>
    Private Shared Function PreLoginReply() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Private Shared Function LoginReply(login As Byte()) As Byte()
        ' The database named at login is reported as the current one without any check that it
        ' exists. SQL Server refuses a login to an unknown database.
        Dim database = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        Return Token(
            Sub(w)
                WriteEnvChange(w, 1, database, "master")
                w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7))
                ' The session and every text column report a case-insensitive collation. String
                ' comparison, however, follows SQLite's rules, where = between strings is
                ' case-sensitive by default.
                w.Write(CByte(Collation.Length)) : w.Write(Collation) : w.Write(CByte(0))
                WriteEnvChange(w, 4, PacketSize.ToString(), PacketSize.ToString())
                Dim program = "SQL Server stand-in"
                w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4)) : w.Write(CByte(1))
                w.Write(New Byte() {&H74, 0, 0, 4})
                WriteBVarChar(w, program)
                w.Write(New Byte() {16, 0, 0, 0})
                WriteDone(w, TokenDone, 0, 0, 0)
            End Sub)
    End Function

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2)) : w.Write(type)
        WriteBVarChar(w, newValue)
        WriteBVarChar(w, oldValue)
    End Sub

#End Region

#Region " Requests "

    Private Function RunBatch(message As Byte()) As Byte()
        Dim headersLength = BitConverter.ToInt32(message, 0)
        Dim sql = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
        Return Execute(sql, New List(Of SqliteParameter), False)
    End Function

    ''' <summary>
    ''' Only sp_executesql: the statement, the parameter declarations (not needed, since SQLite
    ''' takes @Name parameters as they come), then one value per parameter.
    ''' </summary>
    Private Function RunProcedureCall(message As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        reader.BaseStream.Position = BitConverter.ToInt32(message, 0)
        Dim nameLength = reader.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, If(reader.ReadUInt16() = 10, "sp_executesql", "?"),
                           Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2)))
        reader.ReadUInt16()
        Dim values As New List(Of SqliteParameter)
        Try
            If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The stand-in runs no procedure but sp_executesql: " & procedure)
            End If
            While reader.BaseStream.Position < message.Length
                Dim name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
                reader.ReadByte()
                values.Add(New SqliteParameter(name, ReadValue(reader)))
            End While
        Catch ex As Exception When TypeOf ex Is NotSupportedException OrElse TypeOf ex Is EndOfStreamException
            Return Token(Sub(w) WriteError(w, ex.Message, TokenDoneProc))
        End Try
        Dim sql = CStr(values(0).Value)
        Return Execute(sql, values.Skip(2).ToList(), True)
    End Function

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value, for the types that SqlClient infers from
    ''' String, Integer, Long, Boolean, Double, Decimal, DateTime and DBNull values.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H6D : Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6F : Return New SqlDateTime(r.ReadInt32(), r.ReadInt32()).Value
                    Case Else
                        Select Case length
                            Case 1 : Return CInt(r.ReadByte())
                            Case 2 : Return CInt(r.ReadInt16())
                            Case 4 : Return r.ReadInt32()
                            Case Else : Return r.ReadInt64()
                        End Select
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                Dim precision = r.ReadByte(), scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1
                Dim magnitude(15) As Byte
                r.Read(magnitude, 0, length - 1)
                Dim data = Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToInt32(magnitude, i * 4)).ToArray()
                Return New SqlDecimal(precision, scale, positive, data).Value
            Case &HE7 ' NVARCHAR
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(Collation.Length)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPartiallyLengthPrefixed(r)
                Else
                    Dim length = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(data)
            Case &H63 ' NTEXT, for statements over 4000 characters
                r.ReadInt32()
                r.ReadBytes(Collation.Length)
                Dim length = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case Else
                Throw New NotSupportedException("The stand-in reads no parameter of TDS type 0x" & type.ToString("X2"))
        End Select
    End Function

    Private Shared Function ReadPartiallyLengthPrefixed(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

#End Region

#Region " SQLite "

    ''' <summary>
    ''' Runs the statements and answers with a result set for each one that returns columns, then
    ''' the count of rows that the others changed; a failure answers with SQLite's message.
    ''' </summary>
    Private Function Execute(sql As String, parameters As List(Of SqliteParameter), inProcedure As Boolean) As Byte()
        Dim doneToken = If(inProcedure, TokenDoneInProc, TokenDone)
        Dim reply As Byte()
        SyncLock _gate
            Try
                Using command As New SqliteCommand(sql, _database)
                    command.Parameters.AddRange(parameters.ToArray())
                    Using reader = command.ExecuteReader()
                        reply = Token(
                            Sub(w)
                                Do
                                    If reader.FieldCount > 0 Then WriteResultSet(w, reader, doneToken)
                                Loop While reader.NextResult()
                                Dim changed = reader.RecordsAffected
                                ' SQL Server sends a DONE after each statement. Here only result
                                ' sets get their own, and all other statements share this closing
                                ' one, which carries the reader's RecordsAffected.
                                WriteDone(w, doneToken, If(changed >= 0, DoneCount, 0S) Or If(inProcedure, DoneMore, 0S), 0, Math.Max(changed, 0))
                                If inProcedure Then
                                    w.Write(CByte(&H79)) : w.Write(0)
                                    WriteDone(w, TokenDoneProc, 0, 0, 0)
                                End If
                            End Sub)
                    End Using
                End Using
            Catch ex As Exception
                reply = Token(Sub(w) WriteError(w, ex.Message, If(inProcedure, TokenDoneProc, TokenDone)))
            End Try
        End SyncLock
        Return reply
    End Function

    Private Shared Sub WriteResultSet(w As BinaryWriter, reader As SqliteDataReader, doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i = 0 To row.Length - 1
                row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
            Next
            rows.Add(row)
        End While

        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        Dim kinds(reader.FieldCount - 1) As ColumnKind
        Dim scales(reader.FieldCount - 1) As Byte
        For i = 0 To reader.FieldCount - 1
            Dim column = i
            Dim values = rows.Select(Function(row) row(column)).Where(Function(value) value IsNot Nothing)
            Dim declared = reader.GetDataTypeName(i)
            kinds(i) = KindOf(declared, values.FirstOrDefault())
            ' Every column is flagged nullable and sent with an inferred type. SQL Server reports
            ' each column's real nullability and declared type.
            w.Write(0) : w.Write(CUShort(1)) ' user type; flags: nullable
            Select Case kinds(i)
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case ColumnKind.Decimal
                    Dim declaredScale = Text.RegularExpressions.Regex.Match(declared, ",\s*(\d+)")
                    scales(i) = If(declaredScale.Success, CByte(declaredScale.Groups(1).Value),
                                   values.Select(Function(value) CByte(Decimal.GetBits(CDec(value))(3) >> 16 And &HFF)).DefaultIfEmpty().Max())
                    ' Decimal columns are always reported with precision 38, whatever precision is
                    ' declared. SQL Server reports the declared precision.
                    w.Write(New Byte() {&H6A, 17, 38, scales(i)})
                Case Else
                    ' Text columns are always described as nvarchar(max), sent as partially
                    ' length-prefixed data, and never with their declared length.
                    w.Write(CByte(&HE7)) : w.Write(UShort.MaxValue) : w.Write(Collation)
            End Select
            WriteBVarChar(w, reader.GetName(i))
        Next

        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                WriteValue(w, kinds(i), scales(i), row(i))
            Next
        Next
        WriteDone(w, doneToken, DoneCount Or DoneMore, SelectCommand, rows.Count)
    End Sub

    ''' <summary>
    ''' The column's declared type decides; an expression without one takes its first value's type.
    ''' </summary>
    Private Shared Function KindOf(declared As String, value As Object) As ColumnKind
        declared = If(declared, "").ToUpperInvariant()
        If declared.Contains("BIGINT") Then Return ColumnKind.BigInt
        If declared.Contains("INT") Then Return ColumnKind.Int
        If declared.Contains("BIT") OrElse declared.Contains("BOOL") Then Return ColumnKind.Bit
        If declared.Contains("DATE") OrElse declared.Contains("TIME") Then Return ColumnKind.DateTime
        If declared.Contains("DEC") OrElse declared.Contains("NUM") OrElse declared.Contains("MONEY") Then Return ColumnKind.Decimal
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then Return ColumnKind.Float
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then Return ColumnKind.Text
        ' A column with no declared type whose values are all NULL is sent as text.
        Select Case Type.GetTypeCode(If(value Is Nothing, GetType(String), value.GetType()))
            Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte : Return ColumnKind.Int
            Case TypeCode.Int64 : Return ColumnKind.BigInt
            Case TypeCode.Boolean : Return ColumnKind.Bit
            Case TypeCode.Double, TypeCode.Single : Return ColumnKind.Float
            Case TypeCode.DateTime : Return ColumnKind.DateTime
            Case TypeCode.Decimal : Return ColumnKind.Decimal
            Case Else : Return ColumnKind.Text
        End Select
    End Function

    Private Shared Sub WriteValue(w As BinaryWriter, kind As ColumnKind, scale As Byte, value As Object)
        If value Is Nothing Then
            If kind = ColumnKind.Text Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case ColumnKind.Int : w.Write(CByte(4)) : w.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture))
            Case ColumnKind.BigInt : w.Write(CByte(8)) : w.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture))
            Case ColumnKind.Bit : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(value, CultureInfo.InvariantCulture))
            Case ColumnKind.Float : w.Write(CByte(8)) : w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Case ColumnKind.DateTime
                Dim dateTime As New SqlDateTime(Convert.ToDateTime(value, CultureInfo.InvariantCulture))
                w.Write(CByte(8)) : w.Write(dateTime.DayTicks) : w.Write(dateTime.TimeTicks)
            Case ColumnKind.Decimal
                Dim number = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Convert.ToDecimal(value, CultureInfo.InvariantCulture)), 38, scale)
                w.Write(CByte(17)) : w.Write(CByte(If(number.IsPositive, 1, 0)))
                For Each part In number.Data
                    w.Write(part)
                Next
            Case Else
                Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                w.Write(CULng(text.Length))
                If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                w.Write(0)
        End Select
    End Sub

#End Region

#Region " Tokens "

    Private Shared Sub WriteDone(w As BinaryWriter, doneToken As Byte, status As Short, command As Short, rows As Long)
        w.Write(doneToken) : w.Write(status) : w.Write(command) : w.Write(rows)
    End Sub

    ''' <summary>
    ''' An ERROR token of severity 16, which SqlClient raises as a SqlException, then a DONE that
    ''' marks the error.
    ''' </summary>
    Private Shared Sub WriteError(w As BinaryWriter, message As String, doneToken As Byte)
        Dim server = "127.0.0.1"
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(w, server)
        WriteBVarChar(w, "")
        w.Write(1)
        WriteDone(w, doneToken, DoneError, 0, 0)
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

#End Region

End Class
