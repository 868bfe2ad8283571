' Stand-in for SQL Server, which can't be had here. A small TDS server for the part of the protocol
' that System.Data.SqlClient uses against DataAccess: PRELOGIN (answered "encryption not
' supported"), LOGIN7 and RPC calls of stored procedures. It knows no procedure by name: each call
' runs as the PostgreSQL function of the same name through Npgsql, with the login's user, password
' and initial catalog. The function takes the call's input parameters by name, without the @, and
' returns one row: "RETURN_VALUE" for the return status, a column for each output parameter and,
' where the caller reads XML, "XML", sent first as a one-column NVARCHAR result set.
'
' Settings, as arguments: the port to listen on at 127.0.0.1, and the PostgreSQL server as an
' Npgsql connection string without user or database:
'     dotnet SqlServer.dll 14330 "Host=127.0.0.1;Port=5432"
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Private postgreSql As String

    Sub Main(ByVal args() As String)
        postgreSql = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using connection As New TdsConnection(client.GetStream(), postgreSql)
            Try
                connection.Run()
            Catch ex As IOException
                ' The client went away.
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            End Try
        End Using
        client.Close()
    End Sub
End Module

''' <summary>
''' One client's connection: reads its messages and answers each.
''' </summary>
Friend Class TdsConnection
    Implements IDisposable

    Private Const PRELOGIN_MESSAGE As Byte = &H12, LOGIN7_MESSAGE As Byte = &H10, RPC_MESSAGE As Byte = &H3, ATTENTION_MESSAGE As Byte = &H6
    Private Const REPLY_MESSAGE As Byte = &H4
    Private Const NVARCHAR As Byte = &HE7, INTN As Byte = &H26
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    ' 11.0.3128, as PRELOGIN and LOGINACK give it
    Private Shared ReadOnly version() As Byte = {&HB, &H0, &HC, &H38}

    Private ReadOnly stream As Stream
    Private ReadOnly postgreSql As String
    Private database As NpgsqlConnection
    Private packetSize As Integer = 4096

    Public Sub New(ByVal clientStream As Stream, ByVal postgreSqlServer As String)
        stream = clientStream
        postgreSql = postgreSqlServer
    End Sub

    Public Sub Run()
        Do
            Dim type As Byte
            Dim message As TdsReader = ReadMessage(type)
            If message Is Nothing Then Return
            Dim answer As New TdsWriter
            Select Case type
                Case PRELOGIN_MESSAGE
                    PreLogin(answer)
                Case LOGIN7_MESSAGE
                    If Not Login(message, answer) Then
                        Send(answer)
                        Return
                    End If
                Case RPC_MESSAGE
                    Try
                        Execute(message, answer)
                    Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is NotSupportedException
                        answer = New TdsWriter
                        answer.Error(50000, ex.Message)
                        answer.Done(&HFE, &H2, 0)
                    End Try
                Case ATTENTION_MESSAGE
                    answer.Done(&HFD, &H20, 0)
                Case Else
                    answer.Error(50000, "This server takes only stored procedure calls.")
                    answer.Done(&HFD, &H2, 0)
            End Select
            Send(answer)
        Loop
    End Sub

    ''' <summary>
    ''' The payload of the next message, made of packets up to the one marked end of message, or
    ''' Nothing when the client has closed the connection.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte) As TdsReader
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Return New TdsReader(payload.ToArray())
        Loop
    End Function

    Private Function ReadFully(ByVal buffer() As Byte) As Boolean
        Dim count As Integer = 0
        While count < buffer.Length
            Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Return False
            count += read
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends the answer as tabular result packets of at most the login's packet size.
    ''' </summary>
    Private Sub Send(ByVal answer As TdsWriter)
        Dim payload() As Byte = answer.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim length As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + length = payload.Length
            Dim packet(length + 7) As Byte
            packet(0) = REPLY_MESSAGE
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((length + 8) >> 8)
            packet(3) = CByte((length + 8) And &HFF)
            packet(6) = packetId
            Buffer.BlockCopy(payload, offset, packet, 8, length)
            stream.Write(packet, 0, packet.Length)
            offset += length
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    ''' <summary>
    ''' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then the terminator.
    ''' </summary>
    Private Shared Sub PreLogin(ByVal answer As TdsWriter)
        Dim options()() As Byte = {version.Concat(New Byte(1) {}).ToArray(), New Byte() {&H2}, New Byte() {&H0}, New Byte() {&H0}}
        Dim offset As Integer = options.Length * 5 + 1
        For index As Integer = 0 To options.Length - 1
            answer.Write(CByte(index))
            answer.WriteBigEndian(offset)
            answer.WriteBigEndian(options(index).Length)
            offset += options(index).Length
        Next
        answer.Write(CByte(&HFF))
        For Each value() As Byte In options
            answer.Write(value)
        Next
    End Sub

    ''' <summary>
    ''' Opens the PostgreSQL connection with the login's user, password and initial catalog, and
    ''' answers with the database, the collation, LOGINACK and DONE, or with the error.
    ''' </summary>
    Private Function Login(ByVal message As TdsReader, ByVal answer As TdsWriter) As Boolean
        packetSize = CInt(message.Int32At(8))
        Dim user As String = message.StringAt(40)
        Dim password As String = message.StringAt(44, AddressOf Unscramble)
        Dim catalog As String = message.StringAt(68)
        Dim settings As New NpgsqlConnectionStringBuilder(postgreSql) With {.Username = user, .Password = password, .Database = catalog}
        Try
            database = New NpgsqlConnection(settings.ConnectionString)
            database.Open()
        Catch ex As NpgsqlException
            answer.Error(18456, "Login failed for user '" & user & "'. " & ex.Message)
            answer.Done(&HFD, &H2, 0)
            Return False
        End Try
        answer.EnvChange(1, answer.BVarChar(catalog), answer.BVarChar(""))
        answer.EnvChange(7, {CByte(collation.Length)}.Concat(collation).ToArray(), {CByte(0)})
        Dim ack As New TdsWriter
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, &H0, &H0, &H4})
        ack.Write(ack.BVarChar("SmallLibrary SQL Server stand-in"))
        ack.Write(version)
        answer.Token(&HAD, ack.ToArray())
        answer.Done(&HFD, &H0, 0)
        Return True
    End Function

    ''' <summary>
    ''' LOGIN7 sends the password with each byte's halves swapped and XORed with A5.
    ''' </summary>
    Private Shared Function Unscramble(ByVal value As Byte) As Byte
        value = value Xor CByte(&HA5)
        Return CByte(((value And &HF) << 4) Or (value >> 4))
    End Function

    ''' <summary>
    ''' Runs one RPC request as the PostgreSQL function of the procedure's name and answers with the
    ''' XML result set, the return status, the output parameters and DONEPROC.
    ''' </summary>
    Private Sub Execute(ByVal message As TdsReader, ByVal answer As TdsWriter)
        message.Skip(message.Int32At(0))
        Dim nameLength As Integer = message.UInt16()
        If nameLength = &HFFFF Then Throw New NotSupportedException("Procedures are called by name.")
        Dim procedure As String = message.Ucs2(nameLength).Trim("["c, "]"c)
        message.UInt16()

        Dim parameters As New List(Of TdsParameter)
        While Not message.AtEnd
            parameters.Add(message.Parameter())
        End While

        Dim row As New Dictionary(Of String, Object)
        Using command As New NpgsqlCommand With {.Connection = database}
            Dim arguments As New List(Of String)
            For Each parameter As TdsParameter In parameters.Where(Function(p) Not p.Output)
                arguments.Add(Quote(parameter.Name.TrimStart("@"c)) & " => @p" & arguments.Count)
                command.Parameters.AddWithValue("p" & (arguments.Count - 1), If(parameter.Value, DBNull.Value))
            Next
            command.CommandText = "SELECT * FROM " & Quote(procedure) & "(" & String.Join(", ", arguments) & ")"

            Using reader As NpgsqlDataReader = command.ExecuteReader()
                reader.Read()
                For column As Integer = 0 To reader.FieldCount - 1
                    row(reader.GetName(column)) = If(reader.IsDBNull(column), Nothing, reader.GetValue(column))
                Next
            End Using
        End Using

        If row.ContainsKey("XML") Then WriteXml(answer, CStr(row("XML")))
        answer.Write(CByte(&H79))
        answer.Write(If(row.ContainsKey("RETURN_VALUE"), CInt(row("RETURN_VALUE")), 0))
        For ordinal As Integer = 0 To parameters.Count - 1
            If parameters(ordinal).Output Then
                Dim value As Object = Nothing
                row.TryGetValue(parameters(ordinal).Name.TrimStart("@"c), value)
                answer.ReturnValue(ordinal, parameters(ordinal), value)
            End If
        Next
        answer.Done(&HFE, &H0, 0)
    End Sub

    ''' <summary>
    ''' The XML as one NVARCHAR column, in rows of at most 4000 characters, and DONEINPROC.
    ''' </summary>
    Private Shared Sub WriteXml(ByVal answer As TdsWriter, ByVal xml As String)
        answer.Write(CByte(&H81))
        answer.Write(CShort(1))
        answer.Write(0)
        answer.Write(CShort(1))
        answer.Write(NVARCHAR)
        answer.Write(CShort(8000))
        answer.Write(collation)
        answer.Write(answer.BVarChar("XML"))
        Dim rows As Integer = 0
        For start As Integer = 0 To If(xml, "").Length - 1 Step 4000
            answer.Write(CByte(&HD1))
            answer.WriteNVarChar(xml.Substring(start, Math.Min(4000, xml.Length - start)))
            rows += 1
        Next
        answer.Done(&HFF, &H11, rows)
    End Sub

    Private Shared Function Quote(ByVal name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If database IsNot Nothing Then database.Dispose()
    End Sub

    ''' <summary>
    ''' An RPC parameter: its name, whether it is an output parameter, its TYPE_INFO as sent, so
    ''' that its output value goes back in the same type, and its value.
    ''' </summary>
    Friend Class TdsParameter
        Public Name As String
        Public Output As Boolean
        Public TypeInfo() As Byte
        Public Value As Object
    End Class

    Friend Class TdsReader
        Private ReadOnly data() As Byte
        Private position As Integer

        Public Sub New(ByVal payload() As Byte)
            data = payload
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return position >= data.Length
            End Get
        End Property

        Public Function Int32At(ByVal offset As Integer) As Integer
            Return BitConverter.ToInt32(data, offset)
        End Function

        ''' <summary>
        ''' A LOGIN7 string, from the offset and length at the given place of its header.
        ''' </summary>
        Public Function StringAt(ByVal place As Integer, Optional ByVal decode As Func(Of Byte, Byte) = Nothing) As String
            Dim bytes() As Byte = data.Skip(BitConverter.ToUInt16(data, place)).Take(BitConverter.ToUInt16(data, place + 2) * 2).ToArray()
            If decode IsNot Nothing Then bytes = bytes.Select(decode).ToArray()
            Return Encoding.Unicode.GetString(bytes)
        End Function

        Public Sub Skip(ByVal count As Integer)
            position += count
        End Sub

        Public Function Bytes(ByVal count As Integer) As Byte()
            Dim result() As Byte = data.Skip(position).Take(count).ToArray()
            position += count
            Return result
        End Function

        Public Function [Byte]() As Byte
            Return Bytes(1)(0)
        End Function

        Public Function UInt16() As Integer
            Return BitConverter.ToUInt16(Bytes(2), 0)
        End Function

        Public Function Ucs2(ByVal characters As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(characters * 2))
        End Function

        ''' <summary>
        ''' A parameter of type INTN (an int) or NVARCHAR, the two that DataAccess sends.
        ''' </summary>
        Public Function Parameter() As TdsParameter
            Dim result As New TdsParameter
            result.Name = Ucs2([Byte]())
            result.Output = ([Byte]() And &H1) <> 0
            Dim type As Byte = [Byte]()
            Select Case type
                Case INTN
                    result.TypeInfo = {type, [Byte]()}
                    Dim length As Integer = [Byte]()
                    If length > 0 Then result.Value = BitConverter.ToInt32(Bytes(length), 0)
                Case NVARCHAR
                    result.TypeInfo = {type}.Concat(Bytes(7)).ToArray()
                    Dim length As Integer = UInt16()
                    If length <> &HFFFF Then result.Value = Encoding.Unicode.GetString(Bytes(length))
                Case Else
                    Throw New NotSupportedException("Parameter " & result.Name & " has type " & type & ", which this server does not take.")
            End Select
            Return result
        End Function
    End Class

    Friend Class TdsWriter
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream, Encoding.Unicode)
        End Sub

        Public Function ToArray() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub WriteBigEndian(ByVal value As Integer)
            Write(CByte(value >> 8))
            Write(CByte(value And &HFF))
        End Sub

        Public Function BVarChar(ByVal value As String) As Byte()
            Return {CByte(value.Length)}.Concat(Encoding.Unicode.GetBytes(value)).ToArray()
        End Function

        Public Sub WriteNVarChar(ByVal value As String)
            Write(CShort(value.Length * 2))
            Write(Encoding.Unicode.GetBytes(value))
        End Sub

        ''' <summary>
        ''' A token whose body follows its two-byte length.
        ''' </summary>
        Public Sub Token(ByVal type As Byte, ByVal body() As Byte)
            Write(type)
            Write(CShort(body.Length))
            Write(body)
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
            Token(&HE3, {type}.Concat(newValue).Concat(oldValue).ToArray())
        End Sub

        Public Sub Done(ByVal type As Byte, ByVal status As Short, ByVal rows As Long)
            Write(type)
            Write(status)
            Write(CShort(0))
            Write(rows)
        End Sub

        Public Sub [Error](ByVal number As Integer, ByVal text As String)
            Dim body As New TdsWriter
            body.Write(number)
            body.Write(CByte(1))
            body.Write(CByte(16))
            body.Write(CShort(text.Length))
            body.Write(Encoding.Unicode.GetBytes(text))
            body.Write(body.BVarChar("SmallLibrary"))
            body.Write(CByte(0))
            body.Write(0)
            Token(&HAA, body.ToArray())
        End Sub

        ''' <summary>
        ''' RETURNVALUE of an output parameter, in the type that the caller sent.
        ''' </summary>
        Public Sub ReturnValue(ByVal ordinal As Integer, ByVal parameter As TdsParameter, ByVal value As Object)
            Write(CByte(&HAC))
            Write(CShort(ordinal))
            Write(BVarChar(parameter.Name))
            Write(CByte(1))
            Write(0)
            Write(CShort(0))
            Write(parameter.TypeInfo)
            If parameter.TypeInfo(0) = INTN Then
                Dim size As Byte = parameter.TypeInfo(1)
                Write(If(value Is Nothing, CByte(0), size))
                If value IsNot Nothing Then Write(BitConverter.GetBytes(Convert.ToInt64(value)).Take(size).ToArray())
            ElseIf value Is Nothing Then
                Write(CShort(-1))
            Else
                WriteNVarChar(CStr(value))
            End If
        End Sub
    End Class
End Class
