' Wraps one ADO.NET connection, created through the ODBC, OLE DB or SqlClient provider classes,
' behind integer status codes: 0 means success and 1 means failure. A typical run is
' ConnectByString, optionally BeginTransAction, then OpenQuery, the Set*ParameterByNumber calls,
' RetrieveQuery or ExecuteQuery, GetNext with the GetColumn readers, and finally CloseQuery, the
' commit or rollback, and Disconnect. Four Boolean flags hold the shared state, and every public
' method checks them first, so a call made out of order returns its failure value instead of
' throwing. Runtime errors go through On Error handlers and only the message is kept, in
' LastError.
Option Strict Off
Option Explicit On

Imports System.Data.Common

''' <summary>
''' One instance holds at most one connection, one transaction, one prepared command and one open
''' reader at a time; OpenQuery and BeginTransAction refuse a second one while the first is active.
''' </summary>
Public Class DB

    ''' <summary>
    ''' Holds the message of the most recent caught error. A later successful call does not clear
    ''' it, and a guard failure such as "no connection" returns 1 without setting it.
    ''' </summary>
    Private m_LastError As String
    Private m_DSN As String
    Private m_UID As String
    Private m_PID As String

    ''' <summary>
    ''' These flags are the only record of state; methods test them rather than the provider
    ''' objects, so each flag must be reset wherever its object is closed or released.
    ''' </summary>
    Private m_blnConnectionActive As Boolean = False
    Private m_blnTransactionActive As Boolean = False
    Private m_blnResultSetActive As Boolean = False
    Private m_blnQueryActive As Boolean = False

    Private m_Connection As System.Data.Common.DbConnection
    Private m_Transaction As System.Data.Common.DbTransaction
    Private m_Command As System.Data.Common.DbCommand
    ''' <summary>
    ''' Measured in seconds. It is copied to the command in OpenQuery and again just before each
    ''' run, so a change made between opening and running still applies.
    ''' </summary>
    Private m_CommandTimeout As Integer = 1800
    Private m_DataReader As System.Data.Common.DbDataReader
    ''' <summary>
    ''' Schema table of the open reader, one row per result column in column order; GetColumnLen
    ''' reads its ColumnSize field.
    ''' </summary>
    Private m_DataTable As System.Data.DataTable

    Private Const PARAMETERSKEYPREFIX = "@PARAM"
    ''' <summary>
    ''' Highest parameter index set for the current query, or -1 when none is set; SetParameters
    ''' binds positions 0 through this value.
    ''' </summary>
    Private m_MaxParameterIndex As Integer
    ''' <summary>
    ''' VB Collection of DbParameter objects keyed by prefix plus index. A lookup of a missing key
    ''' raises an error, which ParameterExists relies on.
    ''' </summary>
    Private m_Parameters As Collection

    ''' <summary>
    ''' Any value other than OLEDB or SQL, including this default, makes every factory branch below
    ''' use the ODBC classes.
    ''' </summary>
    Private m_DBType As DBTypes = DBTypes.ODBC

    ''' <summary>
    ''' Selects which provider's connection, command and parameter classes are created.
    ''' </summary>
    Public Enum DBTypes
        ODBC = 1
        OLEDB = 2
        SQL = 3
    End Enum

    Public ReadOnly Property LastError() As String
        Get
            LastError = m_LastError
        End Get
    End Property

    ''' <summary>
    ''' Read when the connection is made and again for every command and parameter created, so it
    ''' should be set before connecting and left unchanged while connected.
    ''' </summary>
    Public Property DBType() As DBTypes
        Get
            DBType = m_DBType
        End Get
        Set(ByVal Value As DBTypes)
            m_DBType = Value
        End Set
    End Property

    ''' <summary>
    ''' A new value is used from the next OpenQuery, RetrieveQuery, ExecuteQuery or Execute call
    ''' onward.
    ''' </summary>
    Public Property CommandTimeout() As Integer
        Get
            CommandTimeout = m_CommandTimeout
        End Get
        Set(ByVal Value As Integer)
            m_CommandTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a keyword connection string from a data source name and credentials, then defers to
    ''' ConnectByString, whose status code it returns.
    ''' </summary>
    Public Function Connect(ByRef DSN As String, ByRef UID As String, ByRef PID As String) As Integer

        Connect = 1

        m_DSN = DSN
        m_UID = UID
        m_PID = PID

        ' For example, DSN "Main" and UID "app" give "DSN=Main;UID=app;PWD=" followed by the
        ' password and a closing semicolon.
        Dim strConnectionString As String = "DSN=" & DSN & ";UID=" & UID & ";PWD=" & PID & ";"

        Connect = ConnectByString(strConnectionString)

    End Function

    ''' <summary>
    ''' Opens a new connection of the current DBType. It returns 0 on success; if Open fails, it
    ''' returns 1 with the message in LastError, and the connection flag stays False.
    ''' </summary>
    Public Function ConnectByString(ByRef ConnectionString As String) As Integer

        ConnectByString = 1

        On Error GoTo ErrorHandler

        ' Any earlier reader, query, transaction and connection are released first, so
        ' reconnecting on the same instance starts from a clean state.
        Disconnect()

        If m_DBType = DBTypes.OLEDB Then
            m_Connection = New System.Data.OleDb.OleDbConnection
        ElseIf m_DBType = DBTypes.SQL Then
            m_Connection = New System.Data.SqlClient.SqlConnection
        Else
            m_Connection = New System.Data.Odbc.OdbcConnection
        End If

        m_Connection.ConnectionString = ConnectionString
        m_Connection.Open()
        m_blnConnectionActive = True

        ' Returning here keeps the success path from falling into the handler; a jump to the
        ' handler leaves the function value at 1.
        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Tears state down in dependency order: reader, pending parameters, transaction, then
    ''' connection. An error at any step jumps straight to the end, so the remaining steps are
    ''' skipped and nothing is written to LastError.
    ''' </summary>
    Public Sub Disconnect()

        On Error GoTo ErrorHandler

        If m_blnResultSetActive Then
            If m_DataReader.IsClosed = False Then
                m_DataReader.Close()
            End If
            m_blnResultSetActive = False
        End If

        If m_blnQueryActive Then
            ClearParameters()
            m_blnQueryActive = False
        End If

        ' An uncommitted transaction is rolled back, never committed, when the connection is
        ' dropped.
        If m_blnTransactionActive Then
            m_Transaction.Rollback()
            m_blnTransactionActive = False
        End If

        If m_blnConnectionActive Then
            m_Connection.Close()
            m_blnConnectionActive = False
        End If

ErrorHandler:
    End Sub

    ''' <summary>
    ''' Starts a transaction on the open connection. It returns 1 without error text when there is
    ''' no connection or a transaction is already active, so transactions cannot be nested.
    ''' </summary>
    Public Function BeginTransAction() As Integer

        On Error GoTo ErrorHandler

        BeginTransAction = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnTransactionActive = True Then
            Exit Function
        End If

        ' Commands created afterwards by OpenQuery or Execute are enlisted in this transaction.
        m_Transaction = m_Connection.BeginTransaction()
        m_blnTransactionActive = True

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Returns 1 when there is nothing to commit. If Commit throws, the flag stays True, so a later
    ''' Disconnect will still try to roll back.
    ''' </summary>
    Public Function CommitTransAction() As Integer

        On Error GoTo ErrorHandler

        CommitTransAction = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnTransactionActive = False Then
            Exit Function
        End If

        m_Transaction.Commit()
        m_blnTransactionActive = False

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Same guards as CommitTransAction. After success, later commands run outside any transaction
    ''' until BeginTransAction is called again.
    ''' </summary>
    Public Function RollBackTransaction() As Integer

        On Error GoTo ErrorHandler

        RollBackTransaction = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnTransactionActive = False Then
            Exit Function
        End If

        m_Transaction.Rollback()
        m_blnTransactionActive = False

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Only prepares the command. Parameters are collected afterwards and bound in RetrieveQuery or
    ''' ExecuteQuery. It returns 1 while a result set is open, until CloseQuery or Disconnect.
    ''' </summary>
    Public Function OpenQuery(ByRef strSQL As String) As Integer

        On Error GoTo ErrorHandler

        OpenQuery = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        ' A command cannot be prepared while an earlier reader or query is still open; CloseQuery
        ' must come first.
        If m_blnResultSetActive = True Then
            Exit Function
        End If

        If m_blnQueryActive = True Then
            Exit Function
        End If

        ' The command class must match the connection's provider, chosen here from the same
        ' DBType.
        If m_DBType = DBTypes.OLEDB Then
            m_Command = New System.Data.OleDb.OleDbCommand
        ElseIf m_DBType = DBTypes.SQL Then
            m_Command = New System.Data.SqlClient.SqlCommand
        Else
            m_Command = New System.Data.Odbc.OdbcCommand
        End If

        m_Command.Connection = m_Connection
        m_Command.CommandText = strSQL
        m_Command.CommandType = System.Data.CommandType.Text
        m_Command.CommandTimeout = m_CommandTimeout

        ' Binds the transaction active at open time; RetrieveQuery and ExecuteQuery bind it again
        ' in case one was started after OpenQuery.
        If m_blnTransactionActive = True Then
            m_Command.Transaction = m_Transaction
        End If

        m_blnQueryActive = True

        ' Starts an empty parameter set, so values from an earlier query never carry over.
        ResetParameters()

        OpenQuery = 0
        Exit Function

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Ends the prepared query; it is a no-op without a connection or an open query. Parameters are
    ''' dropped, so a reopened query needs them set again.
    ''' </summary>
    Public Sub CloseQuery()

        On Error GoTo ErrorHandler

        If m_blnConnectionActive = False Then
            Exit Sub
        End If

        If m_blnQueryActive = False Then
            Exit Sub
        End If

        ' The query's reader is closed with it, so the connection can run the next one.
        If m_blnResultSetActive Then
            If m_DataReader.IsClosed = False Then
                m_DataReader.Close()
            End If
            m_blnResultSetActive = False
        End If

        ' Clears both the command's bound list and the collected collection, which resets the
        ' maximum index to -1.
        ClearParameters()

        m_blnQueryActive = False

ErrorHandler:
    End Sub

    ''' <summary>
    ''' Binds the collected parameters and opens a reader. It returns 1 if a reader is already open,
    ''' no query is prepared, or binding fails.
    ''' </summary>
    Public Function RetrieveQuery() As Integer

        On Error GoTo ErrorHandler
        Dim intResult As Integer

        RetrieveQuery = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = True Then
            Exit Function
        End If

        If m_blnQueryActive = False Then
            Exit Function
        End If

        ' Parameter binding must succeed before execution; a failure here leaves no reader and no
        ' result-set flag.
        intResult = SetParameters()

        If intResult <> 0 Then
            Exit Function
        End If

        m_Command.CommandTimeout = m_CommandTimeout

        If m_blnTransactionActive = True Then
            m_Command.Transaction = m_Transaction
        End If

        m_DataReader = m_Command.ExecuteReader
        ' The schema is captured now, while the reader is fresh, for later column-size lookups.
        m_DataTable = m_DataReader.GetSchemaTable()

        ' Set only after ExecuteReader succeeds, so the GetColumn methods never see a reader that
        ' failed to open.
        m_blnResultSetActive = True

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Advances the reader one row. EOF is set to True only when no row remains; it is never set
    ''' back to False, so the caller starts with False. Reading past the end still returns 0.
    ''' </summary>
    Public Function GetNext(ByRef EOF As Boolean) As Integer

        On Error GoTo ErrorHandler

        GetNext = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        ' A reader closed behind the flag's back counts as a failure rather than as end of data.
        If m_DataReader.IsClosed Then
            Exit Function
        End If

        If m_DataReader.Read = False Then
            EOF = True
            Return 0
        End If

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Returns 0, not 1, when no result set is open, so a zero count can also mean "no reader".
    ''' </summary>
    Public Function ColumnCount() As Integer

        On Error GoTo ErrorHandler

        ColumnCount = 0

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        ColumnCount = m_DataReader.FieldCount
        Exit Function

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Uses zero-based column positions; an out-of-range index is caught and returns an empty
    ''' string.
    ''' </summary>
    Public Function GetColumnName(ByVal ColumnIndex As Integer) As String

        On Error GoTo ErrorHandler

        GetColumnName = ""

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        GetColumnName = m_DataReader.GetName(ColumnIndex)
        Exit Function

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Returns the provider's declared ColumnSize for the column, not the length of the current
    ''' value; a missing or DBNull size fails the CInt and gives 0.
    ''' </summary>
    Public Function GetColumnLen(ByVal ColumnIndex As Integer) As Integer

        On Error GoTo ErrorHandler

        GetColumnLen = 0

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        ' Row ColumnIndex of the schema table describes result column ColumnIndex, so the same
        ' zero-based index works here and with GetColumnByNumber.
        GetColumnLen = CInt(m_DataTable.Rows.Item(ColumnIndex).Item("ColumnSize"))
        Exit Function

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Returns the .NET type name, such as "String", "Int32" or "Guid", and Nothing when no result
    ''' set is open or on error.
    ''' </summary>
    Public Function GetColumnDataType(ByVal ColumnIndex As Integer) As String

        On Error GoTo ErrorHandler

        GetColumnDataType = Nothing

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        Return m_DataReader.GetFieldType(ColumnIndex).Name

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Reads the named column of the current row as text. A database null becomes "", because
    ''' DBNull converts to an empty string.
    ''' </summary>
    Public Function GetColumn(ByRef strColumnName As String) As String

        On Error GoTo ErrorHandler

        GetColumn = ""

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        Dim strTemp As String = m_DataReader.Item(strColumnName).ToString

        ' A GUID keeps its internal spaces untouched and gets the braced upper-case form from
        ' FormatGUID; every other value has leading and trailing spaces trimmed.
        If TypeOf m_DataReader.Item(strColumnName) Is Guid Then
            strTemp = FormatGUID(strTemp)
        Else
            strTemp = Trim(strTemp)
        End If

        Return strTemp

ErrorHandler:
        m_LastError = Err.Description
    End Function

    ''' <summary>
    ''' Wraps a non-empty GUID string in braces and upper-cases it, for example "ab12…" becomes
    ''' "{AB12…}"; an empty string is returned unchanged.
    ''' </summary>
    Private Function FormatGUID(ByRef strGUID As String) As String

        If strGUID.Length > 0 Then
            Return "{" & UCase(strGUID) & "}"
        Else
            Return strGUID
        End If

    End Function

    ''' <summary>
    ''' Copies a binary column of the current row into Image, sized to the exact byte count. It
    ''' returns 1 without a result set or when the column name is not found.
    ''' </summary>
    Public Function GetImage(ByRef strColumnName As String, ByRef Image() As Byte) As Integer

        On Error GoTo ErrorHandler
        Dim lngBytesRead, lngBytesToRead, lngActualBytesRead, lngIndex, lngSize As Integer

        GetImage = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        lngIndex = m_DataReader.GetOrdinal(strColumnName)
        ' A Nothing buffer makes GetBytes return the field's total length without copying. A
        ' length above the Integer range fails the CInt, and the error path returns 1.
        lngSize = CInt(m_DataReader.GetBytes(lngIndex, 0, Nothing, 0, 0))
        ' For a zero length, ReDim Image(0) yields a one-element array holding a single zero byte
        ' rather than an empty array.
        If lngSize <= 0 Then
            ReDim Image(lngSize)
            Return 0
        End If

        ReDim Image(lngSize - 1)
        lngBytesToRead = lngSize
        lngActualBytesRead = 0
        lngBytesRead = 0

        ' Reads in chunks until the whole length is copied. For example, size 10 with a first read
        ' of 6 leaves offset 6 and asks for the remaining 4.
        While (lngBytesRead < lngSize)
            lngActualBytesRead = CInt(m_DataReader.GetBytes(lngIndex, lngBytesRead, Image, lngBytesRead, lngBytesToRead))
            lngBytesRead = lngBytesRead + lngActualBytesRead
            lngBytesToRead = lngSize - lngBytesRead
        End While

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Same chunked copy as GetImage, but addressed by zero-based column position instead of by
    ''' name.
    ''' </summary>
    Public Function GetImageByNumber(ByVal intColumnIndex As Integer, ByRef Image() As Byte) As Integer

        On Error GoTo ErrorHandler
        Dim lngBytesRead, lngBytesToRead, lngActualBytesRead, lngSize As Integer

        GetImageByNumber = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        lngSize = CInt(m_DataReader.GetBytes(intColumnIndex, 0, Nothing, 0, 0))
        If lngSize <= 0 Then
            ReDim Image(lngSize)
            Return 0
        End If

        ReDim Image(lngSize - 1)
        lngBytesToRead = lngSize
        lngActualBytesRead = 0
        lngBytesRead = 0

        While (lngBytesRead < lngSize)
            lngActualBytesRead = CInt(m_DataReader.GetBytes(intColumnIndex, lngBytesRead, Image, lngBytesRead, lngBytesToRead))
            lngBytesRead = lngBytesRead + lngActualBytesRead
            lngBytesToRead = lngSize - lngBytesRead
        End While

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Positional twin of GetColumn, with the same rules for GUIDs, trimming and nulls.
    ''' </summary>
    Public Function GetColumnByNumber(ByVal intColumnIndex As Integer) As String

        On Error GoTo ErrorHandler

        GetColumnByNumber = ""

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnResultSetActive = False Then
            Exit Function
        End If

        Dim strTemp As String = m_DataReader.Item(intColumnIndex).ToString

        If TypeOf m_DataReader.Item(intColumnIndex) Is Guid Then
            strTemp = FormatGUID(strTemp)
        Else
            strTemp = Trim(strTemp)
        End If

        Return strTemp

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Reads a value from the command's bound parameters, typically an output after ExecuteQuery or
    ''' RetrieveQuery. It works only after a run, since SetParameters binds positions 0 to the
    ''' maximum in order; position n is then the parameter set with index n.
    ''' </summary>
    Public Function GetParameterByNumber(ByVal intParameterIndex As Integer) As String

        On Error GoTo ErrorHandler

        GetParameterByNumber = ""

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnQueryActive = False Then
            Exit Function
        End If

        ' A Nothing value makes ToString throw, which lands in the handler and returns "".
        Dim strTemp As String = m_Command.Parameters.Item(intParameterIndex).Value.ToString
        If IsNothing(strTemp) Then
            strTemp = ""
        End If
        strTemp = Trim(strTemp)

        Return strTemp

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Adds a binary input parameter sized to the array. Nothing is checked beforehand, so using
    ''' the same index twice fails when the key is added, and the call returns 1.
    ''' </summary>
    Public Function SetImageParameterByNumber(ByVal intParameterIndex As Integer, ByRef Image() As Byte, Optional ByVal ParameterName As String = "") As Integer

        On Error GoTo ErrorHandler
        Dim lngSize As Integer
        Dim Param As System.Data.Common.DbParameter

        SetImageParameterByNumber = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnQueryActive = False Then
            Exit Function
        End If

        ' Size is the element count: a 10-element array has UBound 9, so the size is 10. A Nothing
        ' array fails here.
        lngSize = UBound(Image) + 1

        If m_DBType = DBTypes.OLEDB Then
            If ParameterName.Length > 0 Then
                Param = New System.Data.OleDb.OleDbParameter(ParameterName, System.Data.OleDb.OleDbType.LongVarBinary, lngSize)
            Else
                Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.OleDb.OleDbType.LongVarBinary, lngSize)
            End If
        ElseIf m_DBType = DBTypes.SQL Then
            If ParameterName.Length > 0 Then
                Param = New System.Data.SqlClient.SqlParameter(ParameterName, System.Data.SqlDbType.Image, lngSize)
            Else
                Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.SqlDbType.Image, lngSize)
            End If
        Else
            ' For ODBC, ParameterName is not used; the parameter is always named by prefix and
            ' index.
            Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.Odbc.OdbcType.Image, lngSize)
        End If

        Param.Direction = System.Data.ParameterDirection.Input
        Param.Value = Image
        ' The collection key is always prefix plus index, even when a custom name was given, so
        ' index lookups work regardless of the name.
        m_Parameters.Add(Param, PARAMETERSKEYPREFIX & intParameterIndex)

        UpdateMaxParameterIndex(intParameterIndex)

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Sets a long-text input parameter at the given index, or updates the one already there. The
    ''' value is trimmed before storing.
    ''' </summary>
    Public Function SetTextParameterByNumber(ByVal intParameterIndex As Integer, ByRef strParameterVal As String, Optional ByVal ParameterName As String = "") As Integer

        On Error GoTo ErrorHandler
        Dim lngSize As Integer
        Dim Param As System.Data.Common.DbParameter

        SetTextParameterByNumber = 1

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnQueryActive = False Then
            Exit Function
        End If

        ' Size is the trimmed length, but at least 999; for example "  abc  " gives 999, while a
        ' 1500-character value gives 1500.
        lngSize = Len(Trim(strParameterVal))
        If lngSize < 999 Then
            lngSize = 999
        End If

        ' On a new index the provider type is LongVarChar, Text or Text depending on DBType; an
        ' existing entry keeps its original type and only its direction, size and value change.
        If ParameterExists(intParameterIndex) = False Then
            If m_DBType = DBTypes.OLEDB Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.OleDb.OleDbParameter(ParameterName, System.Data.OleDb.OleDbType.LongVarChar, lngSize)
                Else
                    Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.OleDb.OleDbType.LongVarChar, lngSize)
                End If
            ElseIf m_DBType = DBTypes.SQL Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.SqlClient.SqlParameter(ParameterName, System.Data.SqlDbType.Text, lngSize)
                Else
                    Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.SqlDbType.Text, lngSize)
                End If
            ElseIf ParameterName.Length > 0 Then
                Param = New System.Data.Odbc.OdbcParameter(ParameterName, System.Data.Odbc.OdbcType.Text, lngSize)
            Else
                Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.Odbc.OdbcType.Text, lngSize)
            End If

            Param.Direction = System.Data.ParameterDirection.Input
            Param.Value = Trim(strParameterVal)
            m_Parameters.Add(Param, PARAMETERSKEYPREFIX & intParameterIndex)

            UpdateMaxParameterIndex(intParameterIndex)
        Else
            ' An index first declared with SetParameterOutByNumber becomes InputOutput once it
            ' receives a value here, so it still returns a value after the run.
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Direction = System.Data.ParameterDirection.InputOutput
            If lngSize > m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Size Then
                m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Size = lngSize
            End If
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Value = Trim(strParameterVal)
        End If

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Like SetTextParameterByNumber, but uses VarChar types and also takes a requested size.
    ''' Failures are recorded in LastError because a Sub returns no status.
    ''' </summary>
    Public Sub SetParameterByNumber(ByVal intParameterIndex As Integer, ByRef strParameterVal As String, Optional ByVal ParameterSize As Integer = 128, Optional ByVal ParameterName As String = "")

        On Error GoTo ErrorHandler
        Dim lngSize As Integer
        Dim Param As System.Data.Common.DbParameter

        If m_blnConnectionActive = False Then
            Exit Sub
        End If

        If m_blnQueryActive = False Then
            Exit Sub
        End If

        ' Size is the largest of 999, the trimmed length and ParameterSize; for example, the
        ' default 128 with a 10-character value gives 999, while ParameterSize 4000 gives 4000.
        lngSize = Len(Trim(strParameterVal))
        If lngSize < 999 Then
            lngSize = 999
        End If
        If ParameterSize > lngSize Then
            lngSize = ParameterSize
        End If

        If ParameterExists(intParameterIndex) = False Then
            If m_DBType = DBTypes.OLEDB Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.OleDb.OleDbParameter(ParameterName, System.Data.OleDb.OleDbType.VarChar, lngSize)
                Else
                    Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.OleDb.OleDbType.VarChar, lngSize)
                End If
            ElseIf m_DBType = DBTypes.SQL Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.SqlClient.SqlParameter(ParameterName, System.Data.SqlDbType.VarChar, lngSize)
                Else
                    Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.SqlDbType.VarChar, lngSize)
                End If
            ElseIf ParameterName.Length > 0 Then
                Param = New System.Data.Odbc.OdbcParameter(ParameterName, System.Data.Odbc.OdbcType.VarChar, lngSize)
            Else
                Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.Odbc.OdbcType.VarChar, lngSize)
            End If

            Param.Direction = System.Data.ParameterDirection.Input
            Param.Value = Trim(strParameterVal)
            m_Parameters.Add(Param, PARAMETERSKEYPREFIX & intParameterIndex)

            UpdateMaxParameterIndex(intParameterIndex)
        Else
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Direction = System.Data.ParameterDirection.InputOutput
            ' On this path the size only grows, so an output declared larger keeps its size.
            If lngSize > m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Size Then
                m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Size = lngSize
            End If
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Value = Trim(strParameterVal)
        End If

        Exit Sub

ErrorHandler:
        m_LastError = Err.Description

    End Sub

    ''' <summary>
    ''' Declares an output-only VarChar parameter with no input value. If the index already holds a
    ''' value, it becomes InputOutput instead, keeping its value and size.
    ''' </summary>
    Public Sub SetParameterOutByNumber(ByVal intParameterIndex As Integer, Optional ByVal ParameterSize As Integer = 2048, Optional ByVal ParameterName As String = "")

        On Error GoTo ErrorHandler
        Dim Param As System.Data.Common.DbParameter

        If m_blnConnectionActive = False Then
            Exit Sub
        End If

        If m_blnQueryActive = False Then
            Exit Sub
        End If

        If ParameterExists(intParameterIndex) = False Then
            If m_DBType = DBTypes.OLEDB Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.OleDb.OleDbParameter(ParameterName, System.Data.OleDb.OleDbType.VarChar, ParameterSize)
                Else
                    Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.OleDb.OleDbType.VarChar, ParameterSize)
                End If
            ElseIf m_DBType = DBTypes.SQL Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.SqlClient.SqlParameter(ParameterName, System.Data.SqlDbType.VarChar, ParameterSize)
                Else
                    Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.SqlDbType.VarChar, ParameterSize)
                End If
            ElseIf ParameterName.Length > 0 Then
                Param = New System.Data.Odbc.OdbcParameter(ParameterName, System.Data.Odbc.OdbcType.VarChar, ParameterSize)
            Else
                Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.Odbc.OdbcType.VarChar, ParameterSize)
            End If

            Param.Direction = System.Data.ParameterDirection.Output
            m_Parameters.Add(Param, PARAMETERSKEYPREFIX & intParameterIndex)

            UpdateMaxParameterIndex(intParameterIndex)
        Else
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Direction = System.Data.ParameterDirection.InputOutput
        End If

        Exit Sub

ErrorHandler:
        m_LastError = Err.Description

    End Sub

    ''' <summary>
    ''' Declares an InputOutput VarChar parameter with no initial value. An existing entry is
    ''' switched to InputOutput and otherwise left as it is.
    ''' </summary>
    Public Sub SetParameterInOutByNumber(ByVal intParameterIndex As Integer, Optional ByVal ParameterSize As Integer = 2048, Optional ByVal ParameterName As String = "")

        On Error GoTo ErrorHandler
        Dim Param As System.Data.Common.DbParameter

        If m_blnConnectionActive = False Then
            Exit Sub
        End If

        If m_blnQueryActive = False Then
            Exit Sub
        End If

        If ParameterExists(intParameterIndex) = False Then
            If m_DBType = DBTypes.OLEDB Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.OleDb.OleDbParameter(ParameterName, System.Data.OleDb.OleDbType.VarChar, ParameterSize)
                Else
                    Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.OleDb.OleDbType.VarChar, ParameterSize)
                End If
            ElseIf m_DBType = DBTypes.SQL Then
                If ParameterName.Length > 0 Then
                    Param = New System.Data.SqlClient.SqlParameter(ParameterName, System.Data.SqlDbType.VarChar, ParameterSize)
                Else
                    Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.SqlDbType.VarChar, ParameterSize)
                End If
            ElseIf ParameterName.Length > 0 Then
                Param = New System.Data.Odbc.OdbcParameter(ParameterName, System.Data.Odbc.OdbcType.VarChar, ParameterSize)
            Else
                Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & intParameterIndex, System.Data.Odbc.OdbcType.VarChar, ParameterSize)
            End If

            Param.Direction = System.Data.ParameterDirection.InputOutput
            m_Parameters.Add(Param, PARAMETERSKEYPREFIX & intParameterIndex)

            UpdateMaxParameterIndex(intParameterIndex)
        Else
            m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex).Direction = System.Data.ParameterDirection.InputOutput
        End If

        Exit Sub

ErrorHandler:
        m_LastError = Err.Description

    End Sub

    ''' <summary>
    ''' Runs a standalone statement on its own command object. It leaves the prepared query, its
    ''' parameters and any reader untouched, and it uses the active transaction if there is one.
    ''' </summary>
    Public Function Execute(ByRef strSQL As String) As Integer

        Dim Command As System.Data.Common.DbCommand

        Execute = 1

        On Error GoTo ErrorHandler

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_DBType = DBTypes.OLEDB Then
            Command = New System.Data.OleDb.OleDbCommand
        ElseIf m_DBType = DBTypes.SQL Then
            Command = New System.Data.SqlClient.SqlCommand
        Else
            Command = New System.Data.Odbc.OdbcCommand
        End If

        Command.Connection = m_Connection
        Command.CommandText = strSQL
        Command.CommandType = System.Data.CommandType.Text
        Command.CommandTimeout = m_CommandTimeout

        If m_blnTransactionActive = True Then
            Command.Transaction = m_Transaction
        End If

        Command.ExecuteNonQuery()
        Command = Nothing

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Runs the prepared command without a reader. The query stays open, so output values can be
    ''' read afterwards and the command can run again with new values; CloseQuery ends it.
    ''' </summary>
    Public Function ExecuteQuery() As Integer

        Dim intResult As Integer

        ExecuteQuery = 1

        On Error GoTo ErrorHandler

        If m_blnConnectionActive = False Then
            Exit Function
        End If

        If m_blnQueryActive = False Then
            Exit Function
        End If

        intResult = SetParameters()

        If intResult <> 0 Then
            Exit Function
        End If

        m_Command.CommandTimeout = m_CommandTimeout

        If m_blnTransactionActive = True Then
            m_Command.Transaction = m_Transaction
        End If

        m_Command.ExecuteNonQuery()

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Probes the collection by key: a missing key raises an error, which the handler turns into
    ''' False.
    ''' </summary>
    Private Function ParameterExists(ByVal intParameterIndex As Integer) As Boolean

        On Error GoTo ErrorHandler
        Dim Param As System.Data.Common.DbParameter

        Param = CType(m_Parameters.Item(PARAMETERSKEYPREFIX & intParameterIndex), System.Data.Common.DbParameter)

        Return True

ErrorHandler:
        Return False

    End Function

    ''' <summary>
    ''' Only ever raises the value, so setting indexes out of order, for example 2 then 0, still
    ''' leaves 2 as the maximum.
    ''' </summary>
    Private Sub UpdateMaxParameterIndex(ByVal intParameterIndex As Integer)

        If intParameterIndex > m_MaxParameterIndex Then
            m_MaxParameterIndex = intParameterIndex
        End If

    End Sub

    ''' <summary>
    ''' Copies the collected parameters onto the command in index order, from 0 to the maximum,
    ''' filling any unset index with a placeholder so positional markers stay aligned. With no
    ''' parameters the maximum is -1, and the loop does not run.
    ''' </summary>
    Private Function SetParameters() As Integer

        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim Param As System.Data.Common.DbParameter
        Dim lngDefaultSize As Integer

        SetParameters = 1
        lngDefaultSize = 999

        ' The command may hold the parameters of an earlier run of this query; they are bound anew.
        m_Command.Parameters.Clear()

        For i = 0 To m_MaxParameterIndex
            If ParameterExists(i) = False Then
                If m_DBType = DBTypes.OLEDB Then
                    Param = New System.Data.OleDb.OleDbParameter(PARAMETERSKEYPREFIX & i, System.Data.OleDb.OleDbType.VarChar, lngDefaultSize)
                    ' For OLE DB and SqlClient, a gap becomes a return-value slot and switches the
                    ' command to stored-procedure mode; for example, setting only indexes 1 and 2
                    ' makes position 0 receive the procedure's return value.
                    Param.Direction = System.Data.ParameterDirection.ReturnValue
                    m_Command.CommandType = System.Data.CommandType.StoredProcedure
                ElseIf m_DBType = DBTypes.SQL Then
                    Param = New System.Data.SqlClient.SqlParameter(PARAMETERSKEYPREFIX & i, System.Data.SqlDbType.VarChar, lngDefaultSize)
                    Param.Direction = System.Data.ParameterDirection.ReturnValue
                    m_Command.CommandType = System.Data.CommandType.StoredProcedure
                Else
                    Param = New System.Data.Odbc.OdbcParameter(PARAMETERSKEYPREFIX & i, System.Data.Odbc.OdbcType.VarChar, lngDefaultSize)
                    ' For ODBC, a gap becomes a VarChar output of 999 characters, and the command
                    ' type stays Text.
                    Param.Direction = System.Data.ParameterDirection.Output
                End If
            Else
                Param = CType(m_Parameters.Item(PARAMETERSKEYPREFIX & i), System.Data.Common.DbParameter)
            End If

            m_Command.Parameters.Add(Param)
        Next i

        Return 0

ErrorHandler:
        m_LastError = Err.Description

    End Function

    ''' <summary>
    ''' Errors are ignored, for example when no command has been created yet. In that case the reset
    ''' below is skipped, since the jump goes straight to the end.
    ''' </summary>
    Private Sub ClearParameters()

        On Error GoTo ErrorHandler

        m_Command.Parameters.Clear()
        ResetParameters()

ErrorHandler:
    End Sub

    ''' <summary>
    ''' Replaces the collection rather than emptying it; -1 means no parameter has been set.
    ''' </summary>
    Private Sub ResetParameters()

        m_Parameters = New Collection
        m_MaxParameterIndex = -1

    End Sub

End Class
