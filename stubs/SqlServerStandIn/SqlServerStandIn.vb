''' <summary>
''' Stand-in for the SQL Server MUGSHOT that R1SmtUpgradeUtility reaches through SqlClient, and DB
''' through FreeTDS under the DSN "Mugshot". It is not SQL Server: it speaks just enough TDS for those
''' two clients (PRELOGIN without encryption, LOGIN7, RPC requests, SQL batches and transaction
''' manager requests), checks each login by opening the ODBC connection with its credentials, and
''' hands each request on to the database behind that DSN, with the values bound as parameters.
''' Usage: SqlServerStandIn.exe [host, default localhost] [ODBC DSN, default MugshotStore]
''' </summary>
Module SqlServerStandIn

    Private Const Port As Integer = 1433
    Private Const PacketPreLogin As Byte = &H12
    Private Const PacketLogin7 As Byte = &H10
    Private Const PacketBatch As Byte = &H1
    Private Const PacketRpc As Byte = &H3
    Private Const PacketReply As Byte = &H4
    Private Const PacketTransaction As Byte = &HE
    Private Const PacketSize As Integer = 4096
    Private Const ProcIdExecuteSql As Integer = 10
    Private Const DoneInProc As Byte = &HFF
    Private Const DoneProc As Byte = &HFE

    Private m_DSN As String

    Sub Main(ByVal args() As String)
        Dim host As String = If(args.Length > 0, args(0), "localhost")
        m_DSN = If(args.Length > 1, args(1), "MugshotStore")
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
        Dim transaction As OdbcTransaction = Nothing
        Try
            Using client
                ' Each reply goes out at once, not held back until the client acknowledges the last.
                client.NoDelay = True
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
                            Send(stream, Execute(connection, transaction, message))
                        Case PacketBatch
                            Send(stream, Batch(connection, transaction, message))
                        Case PacketTransaction
                            Send(stream, Transact(connection, transaction, message))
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

    ''' <summary>
    ''' Sends the reply in packets of at most PacketSize bytes, the last marked end of message.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(payload.Length - offset, PacketSize - 8)
            Dim length As Integer = size + 8
            Dim header As Byte() = {PacketReply, CByte(If(offset + size = payload.Length, 1, 0)), CByte(length \ 256), CByte(length Mod 256), 0, 0, 1, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
        Loop While offset < payload.Length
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
    ''' Runs an RPC request: a procedure by name (see CallProcedure), or sp_executesql. Its EXEC
    ''' statement from SqlClient, e.g. "EXEC Proc @A, 12, @B", runs as {call Proc(?, ?, ?)} with @A
    ''' and @B bound from the call's parameters and 12 as an integer; any other statement, as FreeTDS
    ''' sends it with @P1, @P2, ... for its markers, runs as it is and gives back its rows or row count.
    ''' </summary>
    Private Function Execute(ByVal connection As OdbcConnection, ByVal transaction As OdbcTransaction, ByVal message As Byte()) As Byte()
        Dim reply As New Tokens()
        Try
            Dim reader As New RpcReader(message)
            If reader.ProcName IsNot Nothing Then
                CallProcedure(connection, transaction, reader, reply)
                Return reply.ToArray()
            End If
            If reader.ProcId <> ProcIdExecuteSql Then
                Throw New NotSupportedException("Only sp_executesql and procedures by name are handled here.")
            End If
            Dim statement As String = CStr(reader.ReadParameter().Value)
            reader.ReadParameter()
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Do While reader.HasMore
                Dim parameter As KeyValuePair(Of String, Object) = reader.ReadParameter()
                ' FreeTDS leaves its values unnamed: they are @P1, @P2, ... in order.
                values(If(parameter.Key = "", "@P" & (values.Count + 1), parameter.Key)) = parameter.Value
            Loop

            Dim bound As New List(Of Object)
            Dim exec As Match = Regex.Match(statement, "^\s*EXEC\s+(\w+)\s+(.*?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not exec.Success Then
                Dim sql As String = Regex.Replace(statement, "@P\d+", Function(marker)
                                                                          bound.Add(values(marker.Value))
                                                                          Return "?"
                                                                      End Function)
                Using command As OdbcCommand = NewCommand(sql, connection, transaction, bound), rows As OdbcDataReader = command.ExecuteReader()
                    reply.AddResults(rows, 0, DoneInProc)
                End Using
                reply.AddReturnStatus(0)
                reply.AddDone(False, DoneProc)
                Return reply.ToArray()
            End If
            Dim arguments As String() = exec.Groups(2).Value.Split(","c).Select(Function(a) a.Trim()).ToArray()
            Dim markers As String = String.Join(", ", arguments.Select(Function(a) "?"))
            For Each argument As String In arguments
                Dim number As Integer
                If argument.StartsWith("@") Then
                    bound.Add(values(argument))
                ElseIf Integer.TryParse(argument, number) Then
                    bound.Add(number)
                Else
                    Throw New NotSupportedException("Argument not handled here: " & argument)
                End If
            Next
            Using command As OdbcCommand = NewCommand("{call " & exec.Groups(1).Value & "(" & markers & ")}", connection, transaction, bound)
                command.ExecuteNonQuery()
            End Using
            reply.AddDone(False)
        Catch ex As Exception
            Return Refusal(ex)
        End Try
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Runs a procedure called by name, e.g. F(@P1, @P2 OUTPUT), as SELECT * FROM F(?) with every
    ''' value bound, leaving out the output slots sent without one, so that the schema's DEFAULTs
    ''' hold. A first result column named ret is the return status. The first row's other columns
    ''' fill the output slots in order; a call with none gives them as a result set of every row.
    ''' </summary>
    Private Sub CallProcedure(ByVal connection As OdbcConnection, ByVal transaction As OdbcTransaction, ByVal reader As RpcReader, ByVal reply As Tokens)
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        Dim outputs As New List(Of Integer)
        Do While reader.HasMore
            Dim output As Boolean
            parameters.Add(reader.ReadParameter(output))
            If output Then
                outputs.Add(parameters.Count - 1)
            End If
        Loop
        Dim inputs As List(Of Object) = parameters.Where(Function(p, i) Not outputs.Contains(i) OrElse p.Value IsNot Nothing).Select(Function(p) p.Value).ToList()
        Dim sql As String = "SELECT * FROM " & reader.ProcName & "(" & String.Join(", ", inputs.Select(Function(v) "?")) & ")"
        Using command As OdbcCommand = NewCommand(sql, connection, transaction, inputs), rows As OdbcDataReader = command.ExecuteReader()
            Dim first As Integer = If(rows.FieldCount > 0 AndAlso rows.GetName(0).ToLower() = "ret", 1, 0)
            Dim status As Integer = 0
            Dim values As New List(Of Object)
            If outputs.Count = 0 AndAlso rows.FieldCount > first Then
                reply.AddResults(rows, first, DoneInProc)
            Else
                Dim row As Boolean = rows.Read()
                If row AndAlso first = 1 Then
                    status = CInt(rows(0))
                End If
                For i As Integer = 0 To outputs.Count - 1
                    values.Add(If(row AndAlso first + i < rows.FieldCount, rows(first + i), DBNull.Value))
                Next
            End If
            reply.AddReturnStatus(status)
            For i As Integer = 0 To values.Count - 1
                reply.AddReturnValue(outputs(i), parameters(outputs(i)).Key, values(i))
            Next
        End Using
        reply.AddDone(False, DoneProc)
    End Sub

    ''' <summary>
    ''' Runs a SQL batch as it is and gives back its rows or its row count.
    ''' </summary>
    Private Function Batch(ByVal connection As OdbcConnection, ByVal transaction As OdbcTransaction, ByVal message As Byte()) As Byte()
        Dim reply As New Tokens()
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Try
            Using command As OdbcCommand = NewCommand(Encoding.Unicode.GetString(message, start, message.Length - start), connection, transaction, New List(Of Object)), rows As OdbcDataReader = command.ExecuteReader()
                reply.AddResults(rows, 0, &HFD)
            End Using
        Catch ex As Exception
            Return Refusal(ex)
        End Try
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' A transaction manager request on the connection's own ODBC transaction: begin (5), or commit
    ''' (7) or rollback (8), whose flags after the transaction's name may ask for a new one at once.
    ''' </summary>
    Private Function Transact(ByVal connection As OdbcConnection, ByRef transaction As OdbcTransaction, ByVal message As Byte()) As Byte()
        Dim reply As New Tokens()
        Dim at As Integer = BitConverter.ToInt32(message, 0)
        Dim request As Integer = BitConverter.ToUInt16(message, at)
        Try
            Dim begin As Boolean = request = 5
            If Not begin Then
                begin = (message(at + 3 + message(at + 2) * 2) And 1) = 1
                If transaction IsNot Nothing Then
                    If request = 7 Then
                        transaction.Commit()
                    Else
                        transaction.Rollback()
                    End If
                    transaction = Nothing
                End If
                reply.AddTransaction(CByte(If(request = 7, 9, 10)))
            End If
            If begin Then
                transaction = connection.BeginTransaction()
                reply.AddTransaction(8)
            End If
            reply.AddDone(False)
        Catch ex As Exception
            Return Refusal(ex)
        End Try
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' The reply to a request that failed: ERROR with the failure's text, then DONE marked so.
    ''' </summary>
    Private Function Refusal(ByVal ex As Exception) As Byte()
        Dim reply As New Tokens()
        reply.AddError(50000, 16, ex.Message)
        reply.AddDone(True)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' A command on the connection and its transaction, with its ? markers bound to values in
    ''' order: bytes as an image, integers as integers and the rest as text.
    ''' </summary>
    Private Function NewCommand(ByVal sql As String, ByVal connection As OdbcConnection, ByVal transaction As OdbcTransaction, ByVal values As List(Of Object)) As OdbcCommand
        Dim command As New OdbcCommand(sql, connection, transaction)
        For Each value As Object In values
            command.Parameters.Add("@" & command.Parameters.Count, If(TypeOf value Is Byte(), OdbcType.Image, If(TypeOf value Is Integer, OdbcType.Int, OdbcType.NVarChar))).Value = If(value, DBNull.Value)
        Next
        Return command
    End Function

    ''' <summary>
    ''' Reads an RPC request: its headers, the procedure by number or by name, then each parameter's
    ''' name, status, type and value. Only the types that SqlClient and FreeTDS send for these calls:
    ''' NVARCHAR, NTEXT, VARCHAR (code page 1252) and VARBINARY.
    ''' </summary>
    Private Class RpcReader
        Private ReadOnly m_Message As Byte()
        Private m_Position As Integer
        Public ReadOnly ProcId As Integer
        Public ReadOnly ProcName As String

        Public Sub New(ByVal message As Byte())
            m_Message = message
            m_Position = BitConverter.ToInt32(message, 0)
            Dim nameLength As Integer = ReadUInt16()
            If nameLength = &HFFFF Then
                ProcId = ReadUInt16()
            Else
                ProcName = Encoding.Unicode.GetString(ReadBytes(nameLength * 2))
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

        ''' <summary>
        ''' One parameter's name and value, text or bytes; output tells whether it is sent as an
        ''' output slot (status bit 1).
        ''' </summary>
        Public Function ReadParameter(Optional ByRef output As Boolean = False) As KeyValuePair(Of String, Object)
            Dim nameLength As Integer = m_Message(m_Position)
            m_Position += 1
            Dim name As String = Encoding.Unicode.GetString(ReadBytes(nameLength * 2))
            output = (m_Message(m_Position) And 1) = 1
            m_Position += 1
            Dim type As Byte = m_Message(m_Position)
            m_Position += 1
            Dim value As Byte()
            Select Case type
                Case &HE7, &HA7
                    Dim maxLength As Integer = ReadUInt16()
                    m_Position += 5
                    value = ReadValue(maxLength)
                Case &H63
                    ' A four-byte maximum, the collation, then a four-byte length.
                    m_Position += 9
                    Dim length As Integer = BitConverter.ToInt32(m_Message, m_Position)
                    m_Position += 4
                    value = If(length = -1, Nothing, ReadBytes(length))
                Case &HA5
                    Return New KeyValuePair(Of String, Object)(name, ReadValue(ReadUInt16()))
                Case Else
                    Throw New NotSupportedException("TDS type 0x" & Hex(type) & " is not handled here.")
            End Select
            Dim text As Encoding = If(type = &HA7, Encoding.GetEncoding(1252), Encoding.Unicode)
            Return New KeyValuePair(Of String, Object)(name, If(value Is Nothing, Nothing, text.GetString(value)))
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
        ''' <summary>
        ''' Latin1_General_CI_AS: the server's collation, and that of every text column it sends.
        ''' </summary>
        Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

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
            m_Writer.Write(New Byte() {&HE3, 8, 0, 7, 5})
            m_Writer.Write(Collation)
            m_Writer.Write(CByte(0))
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

        ''' <summary>
        ''' DONE, or the DONEPROC or DONEINPROC given, with the row count when there is one. A
        ''' DONEINPROC is always followed by the procedure's RETURNSTATUS and DONEPROC, so it says more.
        ''' </summary>
        Public Sub AddDone(ByVal failed As Boolean, Optional ByVal token As Byte = &HFD, Optional ByVal count As Integer = -1)
            m_Writer.Write(token)
            m_Writer.Write(CUShort(If(failed, 2, 0) Or If(count >= 0, &H10, 0) Or If(token = DoneInProc, 1, 0)))
            m_Writer.Write(CUShort(0))
            m_Writer.Write(CLng(Math.Max(count, 0)))
        End Sub

        ''' <summary>
        ''' The rows of reader from column first on (COLMETADATA, then a ROW each) and the DONE token
        ''' given with their count; a statement without columns gives only its row count.
        ''' </summary>
        Public Sub AddResults(ByVal reader As OdbcDataReader, ByVal first As Integer, ByVal done As Byte)
            Dim count As Integer = reader.RecordsAffected
            If reader.FieldCount > first Then
                m_Writer.Write(CByte(&H81))
                m_Writer.Write(CUShort(reader.FieldCount - first))
                For i As Integer = first To reader.FieldCount - 1
                    m_Writer.Write(0)
                    m_Writer.Write(CUShort(1))
                    WriteType(reader.GetFieldType(i))
                    m_Writer.Write(CByte(reader.GetName(i).Length))
                    WriteText(reader.GetName(i))
                Next
                count = 0
                Do While reader.Read()
                    m_Writer.Write(CByte(&HD1))
                    For i As Integer = first To reader.FieldCount - 1
                        WriteValue(reader.GetFieldType(i), reader(i))
                    Next
                    count += 1
                Loop
            End If
            AddDone(False, done, count)
        End Sub

        Public Sub AddReturnStatus(ByVal status As Integer)
            m_Writer.Write(CByte(&H79))
            m_Writer.Write(status)
        End Sub

        ''' <summary>
        ''' RETURNVALUE of the output slot at ordinal, typed as its value.
        ''' </summary>
        Public Sub AddReturnValue(ByVal ordinal As Integer, ByVal name As String, ByVal value As Object)
            m_Writer.Write(CByte(&HAC))
            m_Writer.Write(CUShort(ordinal))
            m_Writer.Write(CByte(name.Length))
            WriteText(name)
            m_Writer.Write(CByte(1))
            m_Writer.Write(0)
            m_Writer.Write(CUShort(1))
            WriteType(value.GetType())
            WriteValue(value.GetType(), value)
        End Sub

        ''' <summary>
        ''' ENVCHANGE of a transaction begun (8), committed (9) or rolled back (10), under the one
        ''' descriptor that this stand-in gives every transaction.
        ''' </summary>
        Public Sub AddTransaction(ByVal change As Byte)
            m_Writer.Write(New Byte() {&HE3, 11, 0, change})
            If change = 8 Then
                m_Writer.Write(CByte(8))
                m_Writer.Write(1L)
                m_Writer.Write(CByte(0))
            Else
                m_Writer.Write(CByte(0))
                m_Writer.Write(CByte(8))
                m_Writer.Write(1L)
            End If
        End Sub

        Private Shared Function IsInteger(ByVal type As Type) As Boolean
            Return type Is GetType(Short) OrElse type Is GetType(Integer) OrElse type Is GetType(Long)
        End Function

        ''' <summary>
        ''' TYPE_INFO: bytes as VARBINARY(MAX), integers as INT and anything else as NVARCHAR(4000).
        ''' </summary>
        Private Sub WriteType(ByVal type As Type)
            If type Is GetType(Byte()) Then
                m_Writer.Write(New Byte() {&HA5, &HFF, &HFF})
            ElseIf IsInteger(type) Then
                m_Writer.Write(New Byte() {&H26, 4})
            Else
                m_Writer.Write(New Byte() {&HE7, &H40, &H1F})
                m_Writer.Write(Collation)
            End If
        End Sub

        ''' <summary>
        ''' A value of a type that WriteType wrote: VARBINARY(MAX) in one chunk (PLP), the others with
        ''' their length first. A database null is a length of all ones, or 0 for INT.
        ''' </summary>
        Private Sub WriteValue(ByVal type As Type, ByVal value As Object)
            If type Is GetType(Byte()) Then
                Dim bytes As Byte() = If(IsDBNull(value), Nothing, CType(value, Byte()))
                m_Writer.Write(If(bytes Is Nothing, -1L, bytes.Length))
                If bytes IsNot Nothing Then
                    If bytes.Length > 0 Then
                        m_Writer.Write(bytes.Length)
                        m_Writer.Write(bytes)
                    End If
                    m_Writer.Write(0)
                End If
            ElseIf IsInteger(type) Then
                m_Writer.Write(CByte(If(IsDBNull(value), 0, 4)))
                If Not IsDBNull(value) Then
                    m_Writer.Write(CInt(value))
                End If
            ElseIf IsDBNull(value) Then
                m_Writer.Write(CUShort(&HFFFF))
            Else
                m_Writer.Write(CUShort(value.ToString().Length * 2))
                WriteText(value.ToString())
            End If
        End Sub
    End Class

End Module
