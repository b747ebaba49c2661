' Stand-in for Microsoft SQL Server, which can't be had here. It listens on 127.0.0.1, speaks TDS
' 7.4 to System.Data.SqlClient as Mono's System.Data sends it (PRELOGIN without encryption,
' LOGIN7 for any login, SQL batches and sp_executesql calls) and hands each statement on to a
' PostgreSQL database through Npgsql, which does all the SQL work.
' Usage: SqlServer "<PostgreSQL connection string>" [port, 1433] [T-SQL script run at start]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Private postgres As String
    ' Latin1_General_CI_AS, which SqlClient takes as the server's default collation.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Day0 As New DateTime(1900, 1, 1)

    ''' <summary>
    ''' One statement's outcome: a result set, a count of rows affected (-1 for none), or an error.
    ''' </summary>
    Private Class Result
        Public Names As New List(Of String)
        Public Types As New List(Of Type)
        Public Rows As New List(Of Object())
        Public Count As Integer = -1
        Public [Error] As String
    End Class

    Sub Main(ByVal args As String())
        postgres = New NpgsqlConnectionStringBuilder(args(0)) With {.SearchPath = "dbo,public"}.ToString()
        Using cn As New NpgsqlConnection(postgres)
            cn.Open()
            ' dbo. names the tables' schema; an integer goes into a bit column as SQL Server's does.
            Using cmd As New NpgsqlCommand("create schema if not exists dbo; update pg_catalog.pg_cast set castcontext = 'i' where castsource = 'int4'::regtype and casttarget = 'bool'::regtype", cn)
                cmd.ExecuteNonQuery()
            End Using
            If args.Length > 2 Then
                Dim failed As Result = Execute(cn, File.ReadAllText(args(2)), New List(Of NpgsqlParameter)).Find(Function(r) r.Error IsNot Nothing)
                If failed IsNot Nothing Then
                    Console.Error.WriteLine(args(2) & ": " & failed.Error)
                    Environment.Exit(1)
                End If
            End If
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 1433))
        listener.Start()
        Console.WriteLine("listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using stream As NetworkStream = client.GetStream(), cn As New NpgsqlConnection(postgres)
                cn.Open()
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12
                            Send(stream, PreLogin())
                        Case &H10
                            ' Any LOGIN7 is accepted without checking the user, password or
                            ' database, unlike SQL Server, which refuses a login it cannot verify.
                            Send(stream, LoginAck())
                        Case &H1
                            Dim start As Integer = BitConverter.ToInt32(message, 0)
                            Send(stream, Tokens(Execute(cn, Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of NpgsqlParameter)), False))
                        Case &H3
                            Send(stream, Rpc(cn, message))
                        Case &H6
                            Send(stream, Done(&HFD, &H20, 0))
                        Case Else
                            ' Every other message type, transaction manager requests among them,
                            ' gets only an error reply here, while SQL Server handles them.
                            Send(stream, Tokens(New List(Of Result) From {New Result With {.Error = "TDS message type " & type & " is not supported."}}, False))
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message, or Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadAll(stream, header) Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadAll(stream, data) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadAll(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular result packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal reply As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            ' Replies always go out in packets of at most 4096 bytes, ignoring the packet size the
            ' client asks for in LOGIN7, which SQL Server agrees to and reports back.
            Dim size As Integer = Math.Min(4088, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(reply, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreLogin() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS, then their data.
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        ' The ENCRYPTION answer declines encryption, so no TLS handshake ever follows, whereas SQL
        ' Server can encrypt the login and the session.
        Dim data As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim ms As New MemoryStream
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            ms.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(lengths(i))}, 0, 5)
            offset += lengths(i)
        Next
        ms.WriteByte(&HFF)
        For Each d As Byte() In data
            ms.Write(d, 0, d.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function LoginAck() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        ' ENVCHANGE: the collation.
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name As Byte() = Encoding.Unicode.GetBytes("SqlServer")
        w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + name.Length + 4)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, &H4}) : w.Write(CByte(name.Length \ 2)) : w.Write(name) : w.Write(New Byte() {16, 0, 0, 0})
        ' Only the collation ENVCHANGE is sent, whereas SQL Server's login reply also reports the
        ' database, the language and the packet size.
        w.Write(Done(&HFD, 0, 0))
        Return ms.ToArray()
    End Function

    Private Function Done(ByVal token As Byte, ByVal status As Short, ByVal count As Long) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(count)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' An RPC call of sp_executesql: the statement, the parameters' declarations, then the values.
    ''' </summary>
    Private Function Rpc(ByVal cn As NpgsqlConnection, ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(nameLength)))
        r.ReadUInt16()
        Dim values As New List(Of NpgsqlParameter)
        While r.BaseStream.Position < message.Length
            Dim name As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New NpgsqlParameter(name, ReadValue(r)))
        End While
        ' Only sp_executesql can be called, by name or by its numeric id; SQL Server would run any
        ' stored procedure the database holds.
        If procedure <> "#10" AndAlso procedure.ToLowerInvariant() <> "sp_executesql" Then
            Return Tokens(New List(Of Result) From {New Result With {.Error = "Could not find stored procedure '" & procedure & "'."}}, True)
        End If
        Return Tokens(Execute(cn, values(0).Value.ToString(), values.Skip(2).ToList()), True)
    End Function

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value, for the types SqlClient sends.
    ''' </summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H68
                        Return data(0) <> 0
                    Case &H6D
                        Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H6F
                        If length = 4 Then Return Day0.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return Day0.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                    Case Else
                        Dim padded(7) As Byte
                        Array.Copy(data, padded, length)
                        Dim value As Long = BitConverter.ToInt64(padded, 0)
                        If length = 8 Then Return value
                        If length = 2 Then Return CShort(value - If(value > Short.MaxValue, 65536, 0))
                        If length = 1 Then Return CByte(value)
                        Return CInt(value - If(value > Integer.MaxValue, 4294967296L, 0))
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As Byte() = r.ReadBytes(length - 1).Concat(New Byte() {0}).ToArray()
                Dim value As Decimal = CDec(New BigInteger(magnitude))
                For i As Integer = 1 To scale
                    value /= 10D
                Next
                Return If(positive, value, -value)
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    data = chunks.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case &H63, &H23
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Return If(type = &H63, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
        End Select
        ' A parameter of any other type throws out of Rpc, and Serve then drops the whole
        ' connection, where SQL Server accepts such parameters.
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
    End Function

    ''' <summary>
    ''' Runs each statement of a T-SQL batch on PostgreSQL, in order, stopping at the first error.
    ''' </summary>
    Private Function Execute(ByVal cn As NpgsqlConnection, ByVal sql As String, ByVal parameters As List(Of NpgsqlParameter)) As List(Of Result)
        Dim results As New List(Of Result)
        Try
            For Each statement As String In TSql.Translate(sql)
                Dim result As New Result
                results.Add(result)
                Using cmd As New NpgsqlCommand(statement, cn)
                    For Each p As NpgsqlParameter In parameters
                        If statement.IndexOf(p.ParameterName, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.Add(p.Clone())
                    Next
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            result.Count = reader.RecordsAffected
                        Else
                            For i As Integer = 0 To reader.FieldCount - 1
                                result.Names.Add(reader.GetName(i))
                                result.Types.Add(reader.GetFieldType(i))
                            Next
                            While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                reader.GetValues(row)
                                result.Rows.Add(row)
                            End While
                            result.Count = result.Rows.Count
                        End If
                    End Using
                End Using
            Next
        Catch ex As Exception When TypeOf ex Is PostgresException OrElse TypeOf ex Is FormatException
            If results.Count = 0 Then results.Add(New Result)
            results(results.Count - 1).Error = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' The token stream of a batch's or an RPC's results: each result set or count, then DONE
    ''' (DONEINPROC and a final DONEPROC for an RPC), or ERROR where a statement failed.
    ''' </summary>
    Private Function Tokens(ByVal results As List(Of Result), ByVal rpc As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        For i As Integer = 0 To results.Count - 1
            Dim result As Result = results(i)
            Dim more As Boolean = rpc OrElse i < results.Count - 1
            If result.Error IsNot Nothing Then
                Dim text As Byte() = Encoding.Unicode.GetBytes(result.Error)
                Dim server As Byte() = Encoding.Unicode.GetBytes("SqlServer")
                w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
                ' Every error goes out as number 50000, state 1 and severity 16, carrying
                ' PostgreSQL's message text, while SQL Server sends its own number, state and
                ' wording for each kind of error.
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CShort(text.Length \ 2)) : w.Write(text) : w.Write(CByte(server.Length \ 2)) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
                w.Write(Done(If(rpc, CByte(&HFF), CByte(&HFD)), CShort(If(more, 3, 2)), 0))
                Continue For
            End If
            If result.Names.Count > 0 Then WriteResultSet(w, result)
            w.Write(Done(If(rpc, CByte(&HFF), CByte(&HFD)), CShort(If(more, 1, 0) Or If(result.Count >= 0, &H10, 0)), Math.Max(result.Count, 0)))
        Next
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            w.Write(Done(&HFE, 0, 0))
        ElseIf results.Count = 0 Then
            w.Write(Done(&HFD, 0, 0))
        End If
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' COLMETADATA and ROW tokens, with each value in the type SQL Server would give it: integers
    ''' as INTN, booleans as BITN, numerics as DECIMALN at the largest scale among the rows,
    ''' floating point as FLTN, timestamps as DATETIMEN, anything else as NVARCHAR.
    ''' </summary>
    Private Sub WriteResultSet(ByVal w As BinaryWriter, ByVal result As Result)
        Dim columns As Integer = result.Names.Count
        Dim scales(columns - 1) As Integer
        Dim long_text(columns - 1) As Boolean
        For Each row As Object() In result.Rows
            For c As Integer = 0 To columns - 1
                If TypeOf row(c) Is Decimal Then scales(c) = Math.Max(scales(c), Decimal.GetBits(row(c))(3) >> 16 And &HFF)
                If TypeOf row(c) Is String AndAlso row(c).Length > 4000 Then long_text(c) = True
            Next
        Next
        w.Write(CByte(&H81)) : w.Write(CShort(columns))
        For c As Integer = 0 To columns - 1
            ' Every column is flagged nullable and typed from the .NET type of PostgreSQL's values
            ' rather than from the declared column. Each text column becomes NVARCHAR(4000), or
            ' NVARCHAR(MAX) when a value exceeds 4000 characters. Each numeric becomes DECIMAL
            ' with precision 38, and floating point is always 8 bytes. SQL Server reports each
            ' column's declared type and nullability.
            w.Write(0) : w.Write(CShort(1))
            Select Case Type.GetTypeCode(result.Types(c))
                Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case TypeCode.Decimal : w.Write(New Byte() {&H6A, 17, 38, CByte(scales(c))})
                Case TypeCode.Single, TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Else
                    w.Write(CByte(&HE7)) : w.Write(If(long_text(c), CUShort(&HFFFF), CUShort(8000))) : w.Write(Collation)
            End Select
            Dim name As Byte() = Encoding.Unicode.GetBytes(result.Names(c))
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To columns - 1
                Dim value As Object = row(c)
                Dim code As TypeCode = Type.GetTypeCode(result.Types(c))
                If IsDBNull(value) Then
                    Select Case code
                        Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Decimal, TypeCode.Single, TypeCode.Double, TypeCode.DateTime
                            w.Write(CByte(0))
                        Case Else
                            If long_text(c) Then w.Write(UInt64.MaxValue) Else w.Write(CUShort(&HFFFF))
                    End Select
                    Continue For
                End If
                Select Case code
                    Case TypeCode.Int16 : w.Write(CByte(2)) : w.Write(CShort(value))
                    Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(value))
                    Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(value))
                    Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(If(CBool(value), CByte(1), CByte(0)))
                    Case TypeCode.Decimal
                        Dim scaled As Decimal = Math.Abs(CDec(value))
                        For i As Integer = 1 To scales(c)
                            scaled *= 10D
                        Next
                        Dim magnitude(15) As Byte
                        Dim bytes As Byte() = New BigInteger(Decimal.Truncate(scaled)).ToByteArray()
                        Array.Copy(bytes, magnitude, Math.Min(bytes.Length, 16))
                        w.Write(CByte(17)) : w.Write(If(CDec(value) < 0, CByte(0), CByte(1))) : w.Write(magnitude)
                    Case TypeCode.Single, TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(value))
                    Case TypeCode.DateTime
                        Dim time As DateTime = CDate(value)
                        w.Write(CByte(8)) : w.Write((time.Date - Day0).Days) : w.Write(CUInt(Math.Round((time - time.Date).TotalMilliseconds * 0.3)))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(value.ToString())
                        If long_text(c) Then
                            w.Write(CULng(text.Length))
                            If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                            w.Write(0)
                        Else
                            w.Write(CUShort(text.Length)) : w.Write(text)
                        End If
                End Select
            Next
        Next
    End Sub
End Module
