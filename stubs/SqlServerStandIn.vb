''' <summary>
''' Stand-in for the ERP's Microsoft SQL Server, for running and testing MobileOfflineData where no
''' SQL Server can be had: a small TDS 7.4 server on 127.0.0.1 without encryption. It answers a
''' login, SQL batches and stored procedure calls (RPC) from an in-memory SQLite database loaded
''' from a script; each procedure's body is a SELECT kept in the table procedures(name, body),
''' whose parameters (@intCmpSeq, ...) are bound from the call.
''' Start: SqlServerStandIn.exe port script.sql user password
''' </summary>
Public Class SqlServerStandIn
    Private ReadOnly db As SQLiteConnection
    Private ReadOnly user As String
    Private ReadOnly password As String

    Public Shared Sub Main(args As String())
        Dim server As New SqlServerStandIn(args(1), args(2), args(3))
        Console.WriteLine("Listening on 127.0.0.1," & server.Start(CInt(args(0))))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(script As String, login As String, loginPassword As String)
        user = login
        password = loginPassword
        db = New SQLiteConnection("Data Source=:memory:")
        db.Open()
        Using command As New SQLiteCommand(File.ReadAllText(script), db)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 (port 0 takes a free one) and serves each client on a thread of its
    ''' own; returns the port.
    ''' </summary>
    Public Function Start(port As Integer) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim worker As New Threading.Thread(Sub() Serve(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            End Sub)
        acceptor.IsBackground = True
        acceptor.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(client As TcpClient)
        Dim loggedIn = False
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing OrElse (Not loggedIn AndAlso (type = 1 OrElse type = 3)) Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream)
                    Select Case type
                        Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported
                            reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            loggedIn = Login(message, reply)
                        Case 1 ' SQL batch: the text follows ALL_HEADERS; T-SQL's isNull is SQLite's ifnull
                            Dim start = BitConverter.ToInt32(message, 0)
                            Dim sql = Encoding.Unicode.GetString(message, start, message.Length - start)
                            Run(RegularExpressions.Regex.Replace(sql, "\bisNull\s*\(", "ifnull(", RegularExpressions.RegexOptions.IgnoreCase), Nothing, reply)
                        Case 3
                            Rpc(message, reply)
                        Case Else
                            Continue Do
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                    If type = &H10 AndAlso Not loggedIn Then Exit Do
                Loop
            End Using
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks LOGIN7's user and password (each password byte is XORed with 0xA5 and its nibbles
    ''' swapped by the client) and answers LOGINACK, or error 18456 as SQL Server does.
    ''' </summary>
    Private Function Login(message As Byte(), reply As BinaryWriter) As Boolean
        Dim loginUser = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 40), 2 * BitConverter.ToUInt16(message, 42))
        Dim passwordBytes(2 * BitConverter.ToUInt16(message, 46) - 1) As Byte
        Array.Copy(message, BitConverter.ToUInt16(message, 44), passwordBytes, 0, passwordBytes.Length)
        For i = 0 To passwordBytes.Length - 1
            Dim b = passwordBytes(i) Xor &HA5
            passwordBytes(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        If loginUser <> user OrElse Encoding.Unicode.GetString(passwordBytes) <> password Then
            WriteError(reply, 18456, 14, "Login failed for user '" & loginUser & "'.", &HFD)
            Return False
        End If
        Dim name = Encoding.Unicode.GetBytes("SqlServerStandIn")
        reply.Write(CByte(&HAD))
        reply.Write(CUShort(10 + name.Length))
        reply.Write(New Byte() {1, &H74, 0, 0, 4, name.Length / 2})
        reply.Write(name)
        reply.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(reply, &HFD, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' Runs a stored procedure: its name (US_VARCHAR) and option flags follow ALL_HEADERS, then each
    ''' parameter as name, status, INTN or DATETIMN type and value.
    ''' </summary>
    Private Sub Rpc(message As Byte(), reply As BinaryWriter)
        Dim pos = BitConverter.ToInt32(message, 0)
        Dim nameLength = BitConverter.ToUInt16(message, pos)
        Dim name = Encoding.Unicode.GetString(message, pos + 2, 2 * nameLength)
        pos += 4 + 2 * nameLength
        Dim parameters As New Dictionary(Of String, Object)
        While pos < message.Length
            Dim parameterName = Encoding.Unicode.GetString(message, pos + 1, 2 * message(pos))
            pos += 1 + 2 * message(pos) + 1
            Dim type = message(pos)
            Dim length = message(pos + 2)
            pos += 3
            If type = &H26 Then
                parameters(parameterName) = BitConverter.ToInt32(message, pos)
            ElseIf type = &H6F Then ' days since 1900-01-01, then 1/300 seconds
                parameters(parameterName) = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(message, pos)).AddMilliseconds(BitConverter.ToUInt32(message, pos + 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                WriteError(reply, 8016, 16, "Parameter " & parameterName & " has a type this stand-in does not read.", &HFE)
                Return
            End If
            pos += length
        End While
        Dim body As Object
        SyncLock db
            Using command As New SQLiteCommand("select body from procedures where name = @name collate nocase", db)
                command.Parameters.AddWithValue("@name", name)
                body = command.ExecuteScalar()
            End Using
        End SyncLock
        If body Is Nothing Then
            WriteError(reply, 2812, 16, "Could not find stored procedure '" & name & "'.", &HFE)
        Else
            Run(body, parameters, reply)
        End If
    End Sub

    ''' <summary>
    ''' Runs SQL on the database and writes its rows as COLMETADATA, ROW and DONE tokens; a column
    ''' is bigint, float or nvarchar after the values it holds. Inside a procedure (parameters given)
    ''' DONEINPROC, RETURNSTATUS and DONEPROC close it.
    ''' </summary>
    Private Sub Run(sql As String, parameters As Dictionary(Of String, Object), reply As BinaryWriter)
        Dim rows As New List(Of Object())
        Dim names As New List(Of String)
        Dim done As Byte = If(parameters Is Nothing, &HFD, &HFE)
        Try
            SyncLock db
                Using command As New SQLiteCommand(sql, db)
                    If parameters IsNot Nothing Then
                        For Each parameter In parameters
                            command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                        Next
                    End If
                    Using reader = command.ExecuteReader()
                        For i = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                    End Using
                End Using
            End SyncLock
        Catch ex As SQLiteException
            WriteError(reply, 50000, 16, ex.Message, done)
            Return
        End Try
        ' Kinds: 0 no value yet, 1 integer, 2 real, 3 text
        Dim kinds(names.Count - 1) As Integer
        For Each values In rows
            For i = 0 To values.Length - 1
                Dim kind = 3
                Select Case Type.GetTypeCode(values(i).GetType())
                    Case TypeCode.DBNull : kind = 0
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : kind = 1
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : kind = 2
                End Select
                kinds(i) = Math.Max(kinds(i), kind)
            Next
        Next
        If names.Count > 0 Then
            reply.Write(CByte(&H81))
            reply.Write(CUShort(names.Count))
            For i = 0 To names.Count - 1
                reply.Write(0) ' user type
                reply.Write(CUShort(1)) ' nullable
                Select Case kinds(i)
                    Case 1 : reply.Write(New Byte() {&H26, 8})
                    Case 2 : reply.Write(New Byte() {&H6D, 8})
                    Case Else : reply.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' nvarchar(4000), Latin1_General CI_AS
                End Select
                WriteBVarChar(reply, names(i))
            Next
        End If
        For Each values In rows
            reply.Write(CByte(&HD1))
            For i = 0 To values.Length - 1
                If IsDBNull(values(i)) Then
                    reply.Write(If(kinds(i) = 1 OrElse kinds(i) = 2, New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf kinds(i) = 1 Then
                    reply.Write(CByte(8))
                    reply.Write(Convert.ToInt64(values(i)))
                ElseIf kinds(i) = 2 Then
                    reply.Write(CByte(8))
                    reply.Write(Convert.ToDouble(values(i)))
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(values(i), Globalization.CultureInfo.InvariantCulture))
                    reply.Write(CUShort(text.Length))
                    reply.Write(text)
                End If
            Next
        Next
        If done = &HFE Then
            WriteDone(reply, &HFF, &H11, rows.Count)
            reply.Write(CByte(&H79))
            reply.Write(0)
            WriteDone(reply, &HFE, 0, 0)
        Else
            WriteDone(reply, &HFD, &H10, rows.Count)
        End If
    End Sub

    Private Shared Sub WriteError(reply As BinaryWriter, number As Integer, severity As Byte, text As String, done As Byte)
        Dim body As New BinaryWriter(New MemoryStream)
        body.Write(number)
        body.Write(New Byte() {1, severity})
        body.Write(CUShort(text.Length))
        body.Write(Encoding.Unicode.GetBytes(text))
        WriteBVarChar(body, "SqlServerStandIn")
        WriteBVarChar(body, "")
        body.Write(1) ' line number
        Dim bytes = CType(body.BaseStream, MemoryStream).ToArray()
        reply.Write(CByte(&HAA))
        reply.Write(CUShort(bytes.Length))
        reply.Write(bytes)
        WriteDone(reply, done, 2, 0)
    End Sub

    Private Shared Sub WriteDone(reply As BinaryWriter, token As Byte, status As UShort, count As Long)
        reply.Write(token)
        reply.Write(status)
        reply.Write(CUShort(&HC1)) ' SELECT
        reply.Write(count)
    End Sub

    Private Shared Sub WriteBVarChar(writer As BinaryWriter, text As String)
        writer.Write(CByte(text.Length))
        writer.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' Reads one message: packets of an 8-byte header (type, status, big-endian length, ...) until
    ''' the end-of-message status bit; Nothing when the client has gone.
    ''' </summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, data) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim count = 0
        While count < buffer.Length
            Dim read = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Return False
            count += read
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular result packets of at most 4096 bytes.
    ''' </summary>
    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim offset = 0
        Dim packet = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim header As Byte() = {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, packet And &HFF, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packet += 1
        Loop Until offset = data.Length
    End Sub
End Class
