''' <summary>
''' Stand-in for the SQL Server that R1SmtUpgradeUtility reaches through SqlClient. It is not SQL
''' Server: it speaks just enough TDS for that client (PRELOGIN without encryption, LOGIN7, and the
''' RPC call of sp_executesql that carries one EXEC statement), checks each login by opening the
''' ODBC connection with its credentials, and hands each EXEC on to the procedure of the same name
''' in the database behind the DSN, with the values bound as parameters.
''' Usage: SqlServerStandIn.exe [host, default localhost] [ODBC DSN, default Mugshot]
''' </summary>
Module SqlServerStandIn

    Private Const Port As Integer = 1433
    Private Const PacketPreLogin As Byte = &H12
    Private Const PacketLogin7 As Byte = &H10
    Private Const PacketRpc As Byte = &H3
    Private Const PacketReply As Byte = &H4
    Private Const ProcIdExecuteSql As Integer = 10

    Private m_DSN As String

    Sub Main(ByVal args() As String)
        Dim host As String = If(args.Length > 0, args(0), "localhost")
        m_DSN = If(args.Length > 1, args(1), "Mugshot")
        For Each address As IPAddress In Dns.GetHostAddresses(host)
            Dim listener As New TcpListener(address, Port)
            listener.Start()
            Dim accepting As New Thread(Sub() Accept(listener))
            accepting.Start()
        Next
        Console.WriteLine("Listening on " & host & ":" & Port & " for DSN " & m_DSN)
    End Sub

    Private Sub Accept(ByVal listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim connection As OdbcConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                Do While message IsNot Nothing
                    Select Case type
                        Case PacketPreLogin
                            Send(stream, PreLoginReply())
                        Case PacketLogin7
                            Dim reply As New Tokens()
                            connection = Login(message, reply)
                            Send(stream, reply.ToArray())
                            If connection Is Nothing Then
                                Exit Do
                            End If
                        Case PacketRpc
                            Send(stream, Execute(connection, message))
                        Case Else
                            Exit Do
                    End Select
                    message = ReadMessage(stream, type)
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        Finally
            If connection IsNot Nothing Then
                connection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' One message, the payloads of its packets up to the one marked end of message; Nothing once
    ''' the client has closed.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then
                Return Nothing
            End If
            type = header(0)
            Dim payload As Byte() = ReadExactly(stream, header(2) * 256 + header(3) - 8)
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then
                Return message.ToArray()
            End If
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then
                Return Nothing
            End If
            done += n
        Loop
        Return buffer
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim length As Integer = payload.Length + 8
        Dim header As Byte() = {PacketReply, 1, CByte(length \ 256), CByte(length Mod 256), 0, 0, 1, 0}
        stream.Write(header, 0, 8)
        stream.Write(payload, 0, payload.Length)
    End Sub

    ''' <summary>
    ''' Options VERSION, ENCRYPTION (not supported), INSTOPT (the instance matches) and MARS (off).
    ''' </summary>
    Private Function PreLoginReply() As Byte()
        Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim reply As New List(Of Byte)
        Dim offset As Integer = data.Length * 5 + 1
        For i As Integer = 0 To data.Length - 1
            reply.AddRange({CByte(i), CByte(offset \ 256), CByte(offset Mod 256), 0, CByte(data(i).Length)})
            offset += data(i).Length
        Next
        reply.Add(&HFF)
        For Each optionData As Byte() In data
            reply.AddRange(optionData)
        Next
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Opens the ODBC connection with the login's user and password; on failure the reply holds
    ''' SQL Server's login error.
    ''' </summary>
    Private Function Login(ByVal message As Byte(), ByVal reply As Tokens) As OdbcConnection
        Dim user As String = LoginText(message, 40)
        ' Each byte of the password is sent with its nibbles swapped and then XORed with A5.
        Dim password As Byte() = LoginBytes(message, 44)
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next

        Dim connection As New OdbcConnection("DSN=" & m_DSN & ";UID=" & user & ";PWD=" & Encoding.Unicode.GetString(password) & ";")
        Try
            connection.Open()
        Catch ex As OdbcException
            connection.Dispose()
            reply.AddError(18456, 14, "Login failed for user '" & user & "'.")
            reply.AddDone(True)
            Return Nothing
        End Try
        reply.AddCollation()
        reply.AddLoginAck()
        reply.AddDone(False)
        Return connection
    End Function

    ''' <summary>
    ''' A LOGIN7 field, found through the offset and length in characters at position at.
    ''' </summary>
    Private Function LoginBytes(ByVal message As Byte(), ByVal at As Integer) As Byte()
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim length As Integer = BitConverter.ToUInt16(message, at + 2) * 2
        Dim field(length - 1) As Byte
        Array.Copy(message, offset, field, 0, length)
        Return field
    End Function

    Private Function LoginText(ByVal message As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(LoginBytes(message, at))
    End Function

    ''' <summary>
    ''' Runs the EXEC statement of an sp_executesql call, e.g. "EXEC Proc @A, 12, @B", as
    ''' {call Proc(?, ?, ?)} with @A and @B bound from the call's parameters and 12 as an integer.
    ''' </summary>
    Private Function Execute(ByVal connection As OdbcConnection, ByVal message As Byte()) As Byte()
        Dim reply As New Tokens()
        Try
            Dim reader As New RpcReader(message)
            If reader.ProcId <> ProcIdExecuteSql Then
                Throw New NotSupportedException("Only sp_executesql is handled here.")
            End If
            Dim statement As String = CStr(reader.ReadParameter().Value)
            reader.ReadParameter()
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Do While reader.HasMore
                Dim parameter As KeyValuePair(Of String, Object) = reader.ReadParameter()
                values(parameter.Key) = parameter.Value
            Loop

            Dim exec As Match = Regex.Match(statement, "^\s*EXEC\s+(\w+)\s+(.*?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not exec.Success Then
                Throw New NotSupportedException("Only an EXEC statement is handled here: " & statement)
            End If
            Dim arguments As String() = exec.Groups(2).Value.Split(","c).Select(Function(a) a.Trim()).ToArray()
            Dim markers As String = String.Join(", ", arguments.Select(Function(a) "?"))
            Using command As New OdbcCommand("{call " & exec.Groups(1).Value & "(" & markers & ")}", connection)
                For Each argument As String In arguments
                    Dim number As Integer
                    If argument.StartsWith("@") Then
                        Dim value As Object = values(argument)
                        command.Parameters.Add(argument, If(TypeOf value Is Byte(), OdbcType.Image, OdbcType.NVarChar)).Value = If(value, DBNull.Value)
                    ElseIf Integer.TryParse(argument, number) Then
                        command.Parameters.Add("@" & command.Parameters.Count, OdbcType.Int).Value = number
                    Else
                        Throw New NotSupportedException("Argument not handled here: " & argument)
                    End If
                Next
                command.ExecuteNonQuery()
            End Using
            reply.AddDone(False)
        Catch ex As Exception
            reply.AddError(50000, 16, ex.Message)
            reply.AddDone(True)
        End Try
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Reads an RPC request: its headers, the procedure, then each parameter's name, status, type
    ''' and value. Only the types that SqlClient sends for these calls: NVARCHAR and VARBINARY.
    ''' </summary>
    Private Class RpcReader
        Private ReadOnly m_Message As Byte()
        Private m_Position As Integer
        Public ReadOnly ProcId As Integer

        Public Sub New(ByVal message As Byte())
            m_Message = message
            m_Position = BitConverter.ToInt32(message, 0)
            If ReadUInt16() = &HFFFF Then
                ProcId = ReadUInt16()
            End If
            m_Position += 2
        End Sub

        Public ReadOnly Property HasMore As Boolean
            Get
                Return m_Position < m_Message.Length
            End Get
        End Property

        Private Function ReadUInt16() As Integer
            m_Position += 2
            Return BitConverter.ToUInt16(m_Message, m_Position - 2)
        End Function

        Private Function ReadBytes(ByVal count As Integer) As Byte()
            Dim bytes(count - 1) As Byte
            Array.Copy(m_Message, m_Position, bytes, 0, count)
            m_Position += count
            Return bytes
        End Function

        Public Function ReadParameter() As KeyValuePair(Of String, Object)
            Dim nameLength As Integer = m_Message(m_Position)
            m_Position += 1
            Dim name As String = Encoding.Unicode.GetString(ReadBytes(nameLength * 2))
            m_Position += 1
            Dim type As Byte = m_Message(m_Position)
            m_Position += 1
            Dim maxLength As Integer = ReadUInt16()
            Dim value As Byte()
            Select Case type
                Case &HE7
                    m_Position += 5
                    value = ReadValue(maxLength)
                    Return New KeyValuePair(Of String, Object)(name, If(value Is Nothing, Nothing, Encoding.Unicode.GetString(value)))
                Case &HA5
                    Return New KeyValuePair(Of String, Object)(name, ReadValue(maxLength))
                Case Else
                    Throw New NotSupportedException("TDS type 0x" & Hex(type) & " is not handled here.")
            End Select
        End Function

        ''' <summary>
        ''' A value of maxLength FFFF is sent in chunks (PLP); the others have a two-byte length.
        ''' </summary>
        Private Function ReadValue(ByVal maxLength As Integer) As Byte()
            If maxLength <> &HFFFF Then
                Dim length As Integer = ReadUInt16()
                Return If(length = &HFFFF, Nothing, ReadBytes(length))
            End If
            If BitConverter.ToUInt64(m_Message, m_Position) = UInt64.MaxValue Then
                m_Position += 8
                Return Nothing
            End If
            m_Position += 8
            Dim value As New List(Of Byte)
            Dim chunk As Integer = BitConverter.ToInt32(m_Message, m_Position)
            Do While chunk > 0
                m_Position += 4
                value.AddRange(ReadBytes(chunk))
                chunk = BitConverter.ToInt32(m_Message, m_Position)
            Loop
            m_Position += 4
            Return value.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' The reply tokens, little-endian but for LOGINACK's TDS version.
    ''' </summary>
    Private Class Tokens
        Private ReadOnly m_Stream As New MemoryStream()
        Private ReadOnly m_Writer As New BinaryWriter(m_Stream, Encoding.Unicode)

        Public Function ToArray() As Byte()
            Return m_Stream.ToArray()
        End Function

        Private Sub WriteText(ByVal text As String)
            m_Writer.Write(Encoding.Unicode.GetBytes(text))
        End Sub

        Public Sub AddError(ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
            Dim server As String = Environment.MachineName
            m_Writer.Write(CByte(&HAA))
            m_Writer.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
            m_Writer.Write(number)
            m_Writer.Write(CByte(1))
            m_Writer.Write(severity)
            m_Writer.Write(CUShort(text.Length))
            WriteText(text)
            m_Writer.Write(CByte(server.Length))
            WriteText(server)
            m_Writer.Write(CByte(0))
            m_Writer.Write(1)
        End Sub

        ''' <summary>
        ''' ENVCHANGE of the SQL collation (Latin1_General_CI_AS), which the client needs to send
        ''' text parameters.
        ''' </summary>
        Public Sub AddCollation()
            m_Writer.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        End Sub

        Public Sub AddLoginAck()
            Dim name As String = "SqlServerStandIn"
            m_Writer.Write(CByte(&HAD))
            m_Writer.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
            m_Writer.Write(New Byte() {1, &H74, 0, 0, 4})
            m_Writer.Write(CByte(name.Length))
            WriteText(name)
            m_Writer.Write(New Byte() {15, 0, 7, &HD0})
        End Sub

        Public Sub AddDone(ByVal failed As Boolean)
            m_Writer.Write(CByte(&HFD))
            m_Writer.Write(CUShort(If(failed, 2, 0)))
            m_Writer.Write(CUShort(0))
            m_Writer.Write(0L)
        End Sub
    End Class

End Module
