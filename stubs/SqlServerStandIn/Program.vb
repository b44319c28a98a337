' A plain stand-in for SQL Server, for the tests and the example only; not part of the library.
' It listens on 127.0.0.1, speaks the part of TDS 7.4 that System.Data.SqlClient uses (pre-login
' without encryption, login, SQL batches, RPC requests for sp_executesql and stored procedures) and
' hands every statement to PostgreSQL through Npgsql, so the SQL it runs is PostgreSQL's.
' Settings (environment): SQLSTANDIN_PORT (default 14330) and SQLSTANDIN_POSTGRES (an Npgsql
' connection string, default Host=localhost;Port=5432;Username=postgres).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Sub Main()
        Dim port As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330"))
        Dim postgres As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_POSTGRES"), "Host=localhost;Port=5432;Username=postgres")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Session(client, postgres)
            Dim worker As New Thread(AddressOf session.Serve)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module

''' <summary>
''' One client connection and the PostgreSQL connection that runs its statements.
''' </summary>
Public Class Session
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    ' SQL_Latin1_General_CP1_CI_AS: code page 1252 for varchar parameters.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly CodePage1252 As Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252)

    Private ReadOnly client As TcpClient
    Private ReadOnly pg As NpgsqlConnection
    Private reply As MemoryStream
    Private w As BinaryWriter

    Public Sub New(client As TcpClient, postgres As String)
        Me.client = client
        Me.pg = New NpgsqlConnection(postgres)
    End Sub

    Public Sub Serve()
        Dim stream As NetworkStream = client.GetStream()
        Try
            Do
                Dim data As Byte() = Nothing
                Dim type As Integer = ReadMessage(stream, data)
                reply = New MemoryStream()
                w = New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' pre-login
                        PreLogin()
                    Case &H10 ' login: any SQL user is accepted
                        pg.Open()
                        Login()
                    Case &H1 ' SQL batch
                        Respond(DoneToken, Sub() SqlBatch(data))
                    Case &H3 ' RPC request
                        Respond(DoneProcToken, Sub() Rpc(data))
                End Select
                Send(stream, reply.ToArray())
            Loop
        Catch ex As EndOfStreamException ' the client closed the connection
        Catch ex As Exception
            Console.WriteLine("Connection closed: " & ex.Message)
        Finally
            pg.Dispose()
            client.Dispose()
        End Try
    End Sub

#Region "Packets"
    ''' <summary>
    ''' Joins the packets of one message, up to the one whose status says end of message.
    ''' </summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef data As Byte()) As Integer
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        data = message.ToArray()
        Return header(0)
    End Function

    ''' <summary>
    ''' Sends a tabular result in packets of at most 4096 bytes, the size the login agreed.
    ''' </summary>
    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim count As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + count = data.Length
            stream.Write(New Byte() {&H4, If(last, 1, 0), (count + 8) >> 8, (count + 8) And &HFF, 0, 0, packetId And &HFF, 0})
            stream.Write(data, offset, count)
            offset += count
            packetId += 1
        Loop While offset < data.Length
    End Sub
#End Region

#Region "Pre-login and login"
    Private Sub PreLogin()
        ' Options: VERSION at 21 (6 bytes), ENCRYPTION at 27, INSTOPT at 28, MARS at 29, then the
        ' terminator 0xFF; encryption 2 is "not supported".
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login()
        Token(&HE3, Sub(t)
                        t.Write(CByte(1)) ' database
                        BVarChar(t, pg.Database)
                        BVarChar(t, "")
                    End Sub)
        Token(&HE3, Sub(t)
                        t.Write(CByte(7)) ' collation
                        t.Write(CByte(Collation.Length))
                        t.Write(Collation)
                        t.Write(CByte(0))
                    End Sub)
        Token(&HE3, Sub(t)
                        t.Write(CByte(4)) ' packet size
                        BVarChar(t, "4096")
                        BVarChar(t, "4096")
                    End Sub)
        Token(&HAD, Sub(t)
                        t.Write(CByte(1)) ' T-SQL
                        t.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
                        BVarChar(t, "SQL Server stand-in")
                        t.Write(New Byte() {15, 0, 7, &HD0})
                    End Sub)
        Done(DoneToken, 0, 0)
    End Sub
#End Region

#Region "Requests"
    ''' <summary>
    ''' Runs a request; a failure replaces what it wrote with an error token, so SqlClient raises
    ''' SqlException.
    ''' </summary>
    Private Sub Respond(doneKind As Byte, request As Action)
        Try
            request()
        Catch ex As Exception
            reply.SetLength(0)
            Token(&HAA, Sub(t)
                            t.Write(50000) ' number
                            t.Write(CByte(1)) ' state
                            t.Write(CByte(16)) ' class: an error the user can correct
                            t.Write(CUShort(ex.Message.Length))
                            t.Write(Encoding.Unicode.GetBytes(ex.Message))
                            BVarChar(t, "SQL Server stand-in")
                            BVarChar(t, "")
                            t.Write(1) ' line
                        End Sub)
            Done(doneKind, DoneError, 0)
        End Try
    End Sub

    Private Sub SqlBatch(data As Byte())
        Dim headersLength As Integer = BitConverter.ToInt32(data, 0)
        Dim sql As String = Encoding.Unicode.GetString(data, headersLength, data.Length - headersLength)
        Dim firstRow As Dictionary(Of String, Object) = Nothing
        Dim affected As Integer = Run(sql, New List(Of NpgsqlParameter), DoneToken, firstRow)
        Done(DoneToken, If(affected >= 0, DoneCount, 0), affected)
    End Sub

    ''' <summary>
    ''' sp_executesql (procedure ID 10) runs its statement with the parameters after the first two;
    ''' any other name is a PostgreSQL procedure (CALL, with every parameter) or function (SELECT *
    ''' FROM, with the input parameters). Output parameters take the value of the first row's column
    ''' of the same name.
    ''' </summary>
    Private Sub Rpc(data As Byte())
        Dim r As New BinaryReader(New MemoryStream(data))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then
            r.ReadUInt16() ' procedure ID
        Else
            procName = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim parameters As New List(Of NpgsqlParameter)
        Dim outputs As New List(Of NpgsqlParameter)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            Dim isOutput As Boolean = (r.ReadByte() And 1) = 1
            Dim parameter As New NpgsqlParameter(name, ReadValue(r))
            parameters.Add(parameter)
            If isOutput Then outputs.Add(parameter)
        End While

        Dim sql As String
        If procName Is Nothing Then
            sql = CStr(parameters(0).Value)
            parameters.RemoveRange(0, 2)
        Else
            Dim kind As Object
            Using lookup As New NpgsqlCommand("SELECT prokind FROM pg_proc WHERE oid = to_regproc(@name)", pg)
                lookup.Parameters.AddWithValue("name", procName)
                kind = lookup.ExecuteScalar()
            End Using
            Dim isProcedure As Boolean = CStr(kind) = "p"
            If Not isProcedure Then parameters = parameters.Except(outputs).ToList()
            sql = If(isProcedure, "CALL ", "SELECT * FROM ") & procName & "(" &
                String.Join(", ", parameters.Select(Function(p) p.ParameterName & " => @" & p.ParameterName)) & ")"
        End If

        Dim firstRow As Dictionary(Of String, Object) = Nothing
        Dim affected As Integer = Run(sql, parameters, DoneInProcToken, firstRow)
        w.Write(CByte(&H79)) ' return status 0
        w.Write(0)
        For Each output In outputs
            Dim value As Object = output.Value
            If firstRow IsNot Nothing AndAlso firstRow.ContainsKey(output.ParameterName) Then value = firstRow(output.ParameterName)
            Dim column As New Column("@" & output.ParameterName, If(IsDBNull(value), GetType(String), value.GetType()), {value})
            w.Write(CByte(&HAC)) ' RETURNVALUE
            w.Write(CUShort(outputs.IndexOf(output)))
            BVarChar(w, column.Name)
            w.Write(CByte(1)) ' output parameter
            column.WriteMetadata(w)
            column.WriteValue(w, value)
        Next
        Done(DoneProcToken, If(affected >= 0, DoneCount, 0), affected)
    End Sub

    ''' <summary>
    ''' Runs sql on PostgreSQL and writes each result set, closed by a done token of the given kind.
    ''' Returns the rows affected (-1 when no statement changed rows) and the first row by column name.
    ''' </summary>
    Private Function Run(sql As String, parameters As List(Of NpgsqlParameter), doneKind As Byte, ByRef firstRow As Dictionary(Of String, Object)) As Integer
        Using command As New NpgsqlCommand(sql, pg)
            command.Parameters.AddRange(parameters.ToArray())
            Using reader As NpgsqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                        Dim columns As New List(Of Column)
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim ordinal As Integer = i
                            columns.Add(New Column(reader.GetName(i), reader.GetFieldType(i), rows.Select(Function(row) row(ordinal))))
                        Next
                        WriteResultSet(columns, rows)
                        If firstRow Is Nothing AndAlso rows.Count > 0 Then
                            firstRow = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            For i As Integer = 0 To columns.Count - 1
                                firstRow(columns(i).Name) = rows(0)(i)
                            Next
                        End If
                        Done(doneKind, DoneMore Or DoneCount, rows.Count, &HC1)
                    End If
                Loop While reader.NextResult()
                Return reader.RecordsAffected
            End Using
        End Using
    End Function
#End Region

#Region "Tokens"
    Private Sub WriteResultSet(columns As List(Of Column), rows As List(Of Object()))
        w.Write(CByte(&H81)) ' COLMETADATA
        w.Write(CUShort(columns.Count))
        For Each column In columns
            column.WriteMetadata(w)
            BVarChar(w, column.Name)
        Next
        For Each row In rows
            w.Write(CByte(&HD1)) ' ROW
            For i As Integer = 0 To columns.Count - 1
                columns(i).WriteValue(w, row(i))
            Next
        Next
    End Sub

    Private Sub Done(kind As Byte, status As Integer, rowCount As Long, Optional command As Integer = 0)
        w.Write(kind)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(Math.Max(rowCount, 0))
    End Sub

    ''' <summary>
    ''' Writes a token whose body follows a two-byte length.
    ''' </summary>
    Private Sub Token(kind As Byte, body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream()
        body(New BinaryWriter(buffer))
        w.Write(kind)
        w.Write(CUShort(buffer.Length))
        w.Write(buffer.ToArray())
    End Sub

    Private Shared Sub BVarChar(t As BinaryWriter, text As String)
        t.Write(CByte(text.Length))
        t.Write(Encoding.Unicode.GetBytes(text))
    End Sub
#End Region

#Region "Types"
    ''' <summary>
    ''' Reads a parameter's TYPE_INFO and value, for the types SqlClient sends.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Dim maxLength As Integer = 0
        Dim scale As Byte = 0
        Select Case type
            Case &H26, &H68, &H24, &H6D, &H6F ' intn, bitn, guid, floatn, datetimen
                maxLength = r.ReadByte()
            Case &H6A, &H6C ' decimaln, numericn: length, precision, scale
                maxLength = r.ReadByte()
                r.ReadByte()
                scale = r.ReadByte()
            Case &H2A ' datetime2n
                scale = r.ReadByte()
            Case &HA5, &HAD ' varbinary, binary
                maxLength = r.ReadUInt16()
            Case &HA7, &HAF, &HE7, &HEF ' varchar, char, nvarchar, nchar
                maxLength = r.ReadUInt16()
                r.ReadBytes(Collation.Length)
        End Select

        Select Case type
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    Dim total As ULong = r.ReadUInt64() ' PLP: chunks up to a zero length
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream()
                    Dim chunkLength As Integer = r.ReadInt32()
                    While chunkLength > 0
                        chunks.Write(r.ReadBytes(chunkLength))
                        chunkLength = r.ReadInt32()
                    End While
                    bytes = chunks.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(length)
                End If
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(bytes)
                If type = &HA7 OrElse type = &HAF Then Return CodePage1252.GetString(bytes)
                Return bytes
        End Select

        Dim b As Byte() = r.ReadBytes(r.ReadByte())
        If b.Length = 0 Then Return DBNull.Value
        Select Case type
            Case &H26
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                End Select
                Return BitConverter.ToInt64(b, 0)
            Case &H68
                Return b(0) <> 0
            Case &H24
                Return New Guid(b)
            Case &H6D
                If b.Length = 4 Then Return BitConverter.ToSingle(b, 0)
                Return BitConverter.ToDouble(b, 0)
            Case &H6A, &H6C ' sign (1 positive), then the magnitude, least significant byte first
                ReDim Preserve b(16)
                Return New Decimal(BitConverter.ToInt32(b, 1), BitConverter.ToInt32(b, 5), BitConverter.ToInt32(b, 9), b(0) = 0, scale)
            Case &H6F ' days since 1900, then 1/300 seconds
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L \ 3)
            Case &H28 ' days since 0001-01-01
                Return DateTime.MinValue.AddDays(LittleEndian(b, 0, 3))
            Case &H2A ' time in units of 10^-scale seconds, then the date
                Return DateTime.MinValue.AddDays(LittleEndian(b, b.Length - 3, 3)).AddTicks(LittleEndian(b, 0, b.Length - 3) * CLng(10 ^ (7 - scale)))
        End Select
        Throw New NotSupportedException("TDS type 0x" & type.ToString("X2") & " is not supported by the stand-in.")
    End Function

    Private Shared Function LittleEndian(b As Byte(), start As Integer, count As Integer) As Long
        Dim result As Long = 0
        For i As Integer = count - 1 To 0 Step -1
            result = (result << 8) Or b(start + i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The SQL Server type a column or output value is sent as, chosen from its .NET type:
    ''' bit, tinyint to bigint, real, float, numeric(38, widest scale), uniqueidentifier, date,
    ''' datetime2(7), varbinary(max), and nvarchar(max) for text and everything else.
    ''' </summary>
    Private Class Column
        Public ReadOnly Name As String
        Private ReadOnly code As Byte
        Private ReadOnly size As Byte
        Private ReadOnly scale As Byte

        Public Sub New(name As String, type As Type, values As IEnumerable(Of Object))
            Me.Name = name
            If type Is GetType(Boolean) Then
                code = &H68 : size = 1
            ElseIf {GetType(Byte), GetType(Short), GetType(Integer), GetType(Long)}.Contains(type) Then
                code = &H26 : size = Runtime.InteropServices.Marshal.SizeOf(type)
            ElseIf type Is GetType(Single) OrElse type Is GetType(Double) Then
                code = &H6D : size = Runtime.InteropServices.Marshal.SizeOf(type)
            ElseIf type Is GetType(Decimal) Then
                code = &H6C : size = 17
                scale = values.OfType(Of Decimal).Select(Function(d) (Decimal.GetBits(d)(3) >> 16) And &HFF).DefaultIfEmpty(0).Max()
            ElseIf type Is GetType(Guid) Then
                code = &H24 : size = 16
            ElseIf type Is GetType(DateOnly) Then
                code = &H28
            ElseIf type Is GetType(DateTime) Then
                code = &H2A
            ElseIf type Is GetType(Byte()) Then
                code = &HA5
            Else
                code = &HE7
            End If
        End Sub

        ''' <summary>
        ''' User type, flags (nullable) and TYPE_INFO, as a column and a return value both begin.
        ''' </summary>
        Public Sub WriteMetadata(t As BinaryWriter)
            t.Write(0)
            t.Write(CUShort(1))
            t.Write(code)
            Select Case code
                Case &H68, &H26, &H6D, &H24
                    t.Write(size)
                Case &H6C
                    t.Write(New Byte() {size, 38, scale})
                Case &H2A
                    t.Write(CByte(7))
                Case &HA5
                    t.Write(UShort.MaxValue)
                Case &HE7
                    t.Write(UShort.MaxValue)
                    t.Write(Collation)
            End Select
        End Sub

        Public Sub WriteValue(t As BinaryWriter, value As Object)
            If code = &HA5 OrElse code = &HE7 Then ' PLP: total length, one chunk, a zero terminator
                If IsDBNull(value) Then
                    t.Write(ULong.MaxValue)
                    Return
                End If
                Dim bytes As Byte() = If(code = &HA5, value, Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                t.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then
                    t.Write(bytes.Length)
                    t.Write(bytes)
                End If
                t.Write(0)
                Return
            End If
            If IsDBNull(value) Then
                t.Write(CByte(0))
                Return
            End If
            Select Case code
                Case &H68
                    t.Write(size)
                    t.Write(CBool(value))
                Case &H26
                    t.Write(size)
                    t.Write(BitConverter.GetBytes(CLng(value)), 0, size)
                Case &H6D
                    t.Write(size)
                    If size = 4 Then t.Write(CSng(value)) Else t.Write(CDbl(value))
                Case &H24
                    t.Write(size)
                    t.Write(DirectCast(value, Guid).ToByteArray())
                Case &H6C ' adding a zero of the column's scale brings the value to that scale
                    Dim bits As Integer() = Decimal.GetBits(CDec(value) + New Decimal(0, 0, 0, False, scale))
                    t.Write(size)
                    t.Write(CByte(If(bits(3) < 0, 0, 1)))
                    t.Write(bits(0)) : t.Write(bits(1)) : t.Write(bits(2)) : t.Write(0)
                Case &H28
                    t.Write(CByte(3))
                    t.Write(BitConverter.GetBytes(DirectCast(value, DateOnly).DayNumber), 0, 3)
                Case &H2A
                    t.Write(CByte(8))
                    t.Write(BitConverter.GetBytes(CDate(value).TimeOfDay.Ticks), 0, 5)
                    t.Write(BitConverter.GetBytes(CDate(value).Subtract(DateTime.MinValue).Days), 0, 3)
            End Select
        End Sub
    End Class
#End Region
End Class
