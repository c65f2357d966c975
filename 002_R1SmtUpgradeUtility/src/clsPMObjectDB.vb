''' <summary>
''' Wraps a set of stored procedures that add, change, delete, verify, reject and look up stored
''' objects, running each one through the single DB helper held in m_DB. Apart from
''' RetrieveByFPState, each method follows the same cycle: connect with DSN and the database
''' credentials, open a call-escape string, bind numbered arguments, execute, copy output arguments
''' or result rows into the caller's ByRef variables, then disconnect. Many procedures also receive
''' the Site and UserName properties as their first two arguments, so those properties should be set
''' before calling. Failure is reported as 1 and success as 0, and LastError then gives the helper's
''' message.
''' </summary>
Public Class clsPMObjectDB
    Private m_LastError As String
    ''' <summary>
    ''' Data source name handed to m_DB.Connect at the start of every database method; nothing
    ''' connects until a method runs, so it only has to be set before the first call.
    ''' </summary>
    Private m_DSN As String
    ''' <summary>
    ''' Database login passed to Connect together with m_DBPassword on every call; kept apart from
    ''' m_UserName, which is sent to the procedures as data.
    ''' </summary>
    Private m_DBUserName As String
    Private m_DBPassword As String
    ''' <summary>
    ''' Application user name sent to many procedures as the argument right after the site, separate
    ''' from the database login used to connect.
    ''' </summary>
    Private m_UserName As String
    Private m_Password As String
    ''' <summary>
    ''' Site value sent as the first procedure argument by the insert, update, delete, verify,
    ''' reject and several retrieve methods.
    ''' </summary>
    Private m_Site As String
    ''' <summary>
    ''' The one DB helper shared by every method of this instance; each method drives its own
    ''' connect, query and disconnect cycle through it.
    ''' </summary>
    Private m_DB As DB

    'Property - LastError
    Public ReadOnly Property LastError() As String
        Get
            ' Reads the helper's own LastError, so the text describes whatever step of the most
            ' recent method failed inside the DB object rather than anything this class records.
            Return m_DB.LastError
        End Get
    End Property

    'Property - DSN
    Public Property DSN() As String
        Get
            DSN = m_DSN
        End Get
        Set(ByVal Value As String)
            ' Takes effect on the next method call, because each method reads m_DSN when it
            ' connects instead of keeping a connection open between calls.
            m_DSN = Value
        End Set
    End Property

    'Property - DBUserName
    Public Property DBUserName() As String
        Get
            DBUserName = m_DBUserName
        End Get
        Set(ByVal Value As String)
            m_DBUserName = Value
        End Set
    End Property

    'Property - DBPassword
    Public Property DBPassword() As String
        Get
            DBPassword = m_DBPassword
        End Get
        Set(ByVal Value As String)
            m_DBPassword = Value
        End Set
    End Property

    'Property - UserName
    Public Property UserName() As String
        Get
            UserName = m_UserName
        End Get
        Set(ByVal Value As String)
            ' This value is bound as procedure data by the methods that send it, not used for the
            ' database login.
            m_UserName = Value
        End Set
    End Property

    'Property - Password
    Public Property Password() As String
        Get
            Password = m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    'Property - Site
    Public Property Site() As String
        Get
            Site = m_Site
        End Get
        Set(ByVal Value As String)
            ' Bound as the first argument by the methods that pass a site; changing it between
            ' calls changes which site the next call reports.
            m_Site = Value
        End Set
    End Property

    'Constructor
    Public Sub New()
        ' One DB helper serves this instance for its lifetime; methods connect and disconnect it
        ' per call instead of holding a connection here.
        m_DB = New DB

    End Sub

    ''' <summary>
    ''' Adds a new object with its bytes and descriptive codes through ObjectsInsert, using 21
    ''' arguments. Identifier and O_ID travel both ways: Identifier is sent and then read back, and
    ''' O_ID is either supplied by the caller or left empty and filled from the procedure's output.
    ''' On any failure the ByRef arguments keep the values the caller passed.
    ''' </summary>
    Public Function Insert(ByRef D_ID As String, _
                                ByRef R_ID As String, _
                                ByRef F_ID As String, _
                                ByRef FI_ID As String, _
                                ByRef Blob() As Byte, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String, _
                                ByRef O_ID As String) As Object


        Dim rc As Integer

        ' Setting the result to 1 first lets every early Exit Function report failure without
        ' assigning it again; only the success branch changes it to 0.
        Insert = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' rc is an Integer tested as a Boolean, so any nonzero code from Connect counts as
        ' failure; this path leaves without calling Disconnect, unlike every later exit.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsInsert(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        ' From this point the helper has connected, so each exit below calls Disconnect before
        ' leaving.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        ' Argument numbers follow the placeholders after the leading return placeholder, which
        ' takes position 0 and is never bound or read; the site went into 1 and the user name goes
        ' into 2.
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, D_ID, 128, "")
        m_DB.SetParameterByNumber(4, R_ID, 128, "")
        m_DB.SetParameterByNumber(5, F_ID, 128, "")
        m_DB.SetParameterByNumber(6, FI_ID, 128, "")
        ' The object's bytes go through the image setter rather than the string setter, since
        ' every other argument here is bound as text.
        m_DB.SetImageParameterByNumber(7, Blob, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(11, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(12, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(13, ObjectFormatCode, 128, "")
        ' DisplayRotation is sent as its decimal text, e.g. 90 becomes "90"; the procedure
        ' receives all scalar values of this call as strings.
        m_DB.SetParameterByNumber(14, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(15, Identifier, 128, "")
        m_DB.SetParameterByNumber(16, Description, 128, "")
        m_DB.SetParameterByNumber(17, Narrative, 128, "")
        ' Latitude arrives as Object and is converted to Decimal first, so a number or numeric
        ' string works and Nothing becomes 0, while text that is not a number raises a cast
        ' exception before execution.
        m_DB.SetParameterByNumber(18, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(19, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(20, Parent_O_ID, 128, "")

        'Set Optional ObjectID parameter 
        rc = EmptyString(O_ID)
        ' EmptyString returns 0 for a non-empty value. With a caller-supplied O_ID, say "A1",
        ' argument 21 is bound to it and then marked in/out; with an empty or Nothing O_ID it is
        ' marked output-only and only the value read back after execution fills it.
        If rc = 0 Then
            m_DB.SetParameterByNumber(21, O_ID, 128, "")
            ' The value is bound before the direction changes to in/out, the same order used for
            ' Identifier at 15 just before execution.
            m_DB.SetParameterInOutByNumber(21, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(21, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(15, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Success depends only on ExecuteQuery returning 0; the procedure's return placeholder is
        ' never read. On success Identifier, marked in/out at 15, and O_ID at 21 are copied back
        ' before Disconnect, and on failure neither is touched.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(15)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(21)

            'Disconnect
            m_DB.Disconnect()

            'Return
            Insert = 0
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Same flow as Insert and the same procedure name, but with 25 arguments: the four eye
    ''' coordinates take 21 to 24, which pushes the optional O_ID to 25 while Identifier stays at
    ''' 15.
    ''' </summary>
    Public Function InsertEx(ByRef D_ID As String, _
                            ByRef R_ID As String, _
                            ByRef F_ID As String, _
                            ByRef FI_ID As String, _
                            ByRef Blob() As Byte, _
                            ByRef ObjectTypeCode As String, _
                            ByRef ObjectStatusCode As String, _
                            ByRef ImportTypeCode As String, _
                            ByRef ImportMethodCode As String, _
                            ByRef CompressionCode As String, _
                            ByRef ObjectFormatCode As String, _
                            ByRef DisplayRotation As Integer, _
                            ByRef Identifier As String, _
                            ByRef Description As String, _
                            ByRef Narrative As String, _
                            ByRef Latitude As Object, _
                            ByRef Longitude As Object, _
                            ByRef Parent_O_ID As String, _
                            ByVal FirstEyeX As Integer, _
                            ByVal FirstEyeY As Integer, _
                            ByVal SecondEyeX As Integer, _
                            ByVal SecondEyeY As Integer, _
                            ByRef O_ID As String) As Object

        Dim rc As Integer

        InsertEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' As in Insert, a failed connect leaves at once with the result still 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsInsert(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, D_ID, 128, "")
        m_DB.SetParameterByNumber(4, R_ID, 128, "")
        m_DB.SetParameterByNumber(5, F_ID, 128, "")
        m_DB.SetParameterByNumber(6, FI_ID, 128, "")
        m_DB.SetImageParameterByNumber(7, Blob, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(11, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(12, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(13, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(14, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(15, Identifier, 128, "")
        m_DB.SetParameterByNumber(16, Description, 128, "")
        m_DB.SetParameterByNumber(17, Narrative, 128, "")
        m_DB.SetParameterByNumber(18, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(19, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(20, Parent_O_ID, 128, "")
        ' Eye coordinates are passed by value and sent as decimal text, e.g. FirstEyeX 312 becomes
        ' "312" and a negative value keeps its minus sign.
        m_DB.SetParameterByNumber(21, CStr(FirstEyeX), 128, "")
        m_DB.SetParameterByNumber(22, CStr(FirstEyeY), 128, "")
        m_DB.SetParameterByNumber(23, CStr(SecondEyeX), 128, "")
        m_DB.SetParameterByNumber(24, CStr(SecondEyeY), 128, "")
        'Set Optional ObjectID parameter 
        rc = EmptyString(O_ID)
        ' The optional ID sits at 25 here, so any change to the argument list has to move this
        ' binding, the in/out marking and the GetParameterByNumber(25) read together.
        If rc = 0 Then
            m_DB.SetParameterByNumber(25, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(25, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(25, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(15, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' On success the procedure's Identifier and object ID replace the caller's values; a
        ' failed execution leaves both as they were.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(15)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(25)

            'Disconnect
            m_DB.Disconnect()

            'Return
            InsertEx = 0
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Same layout as Insert but calls ObjectsInsertB_ID and sends B_ID as text in argument 7 where
    ''' Insert sends the object's bytes, so no bytes are uploaded by this call.
    ''' </summary>
    Public Function InsertB_ID(ByRef D_ID As String, _
                                ByRef R_ID As String, _
                                ByRef F_ID As String, _
                                ByRef FI_ID As String, _
                                ByRef B_ID As String, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String, _
                                ByRef O_ID As String) As Object

        Dim rc As Integer

        InsertB_ID = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with no arguments changed.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsInsertB_ID(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, D_ID, 128, "")
        m_DB.SetParameterByNumber(4, R_ID, 128, "")
        m_DB.SetParameterByNumber(5, F_ID, 128, "")
        m_DB.SetParameterByNumber(6, FI_ID, 128, "")
        ' Argument 7 is text here; this method never calls the image setter.
        m_DB.SetParameterByNumber(7, B_ID, 128, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(11, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(12, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(13, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(14, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(15, Identifier, 128, "")
        m_DB.SetParameterByNumber(16, Description, 128, "")
        m_DB.SetParameterByNumber(17, Narrative, 128, "")
        m_DB.SetParameterByNumber(18, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(19, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(20, Parent_O_ID, 128, "")

        'Set Optional ObjectID parameter
        rc = EmptyString(O_ID)
        ' The optional O_ID rule is the same as in Insert: a non-empty value is sent and marked
        ' in/out at 21, an empty one is output-only.
        If rc = 0 Then
            m_DB.SetParameterByNumber(21, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(21, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(21, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(15, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Identifier comes back from 15 and O_ID from 21 only when execution returns 0.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(15)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(21)

            'Disconnect
            m_DB.Disconnect()

            'Return
            InsertB_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Adds a thumbnail tied to Full_O_ID through ObjectsThumbnailInsert with 17 arguments.
    ''' Compared with Insert it has no status code, description, narrative, coordinates or parent,
    ''' and adds Full_O_ID and ThumbnailType_ID at 15 and 16, so Identifier moves to 14 and the
    ''' optional O_ID to 17.
    ''' </summary>
    Public Function ThumbnailInsert(ByRef D_ID As String, _
                                    ByRef R_ID As String, _
                                    ByRef F_ID As String, _
                                    ByRef FI_ID As String, _
                                    ByRef Blob() As Byte, _
                                    ByRef ObjectTypeCode As String, _
                                    ByRef ImportTypeCode As String, _
                                    ByRef ImportMethodCode As String, _
                                    ByRef CompressionCode As String, _
                                    ByRef ObjectFormatCode As String, _
                                    ByRef DisplayRotation As Integer, _
                                    ByRef Identifier As String, _
                                    ByRef Full_O_ID As String, _
                                    ByRef ThumbnailType_ID As String, _
                                    ByRef O_ID As String) As Object
        Dim rc As Integer

        ThumbnailInsert = 1 'Assume error
        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 straight away when the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsThumbnailInsert(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, D_ID, 128, "")
        m_DB.SetParameterByNumber(4, R_ID, 128, "")
        m_DB.SetParameterByNumber(5, F_ID, 128, "")
        m_DB.SetParameterByNumber(6, FI_ID, 128, "")
        ' The thumbnail bytes use the image setter in argument 7, the same position Insert uses
        ' for the full object's bytes.
        m_DB.SetImageParameterByNumber(7, Blob, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(11, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(12, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(13, CStr(DisplayRotation), 128, "")
        ' Identifier is bound as input at 14 and only marked in/out after the O_ID handling, so
        ' the value read back on success replaces the caller's.
        m_DB.SetParameterByNumber(14, Identifier, 128, "")
        m_DB.SetParameterByNumber(15, Full_O_ID, 128, "")
        m_DB.SetParameterByNumber(16, ThumbnailType_ID, 128, "")

        ' Set Optional ObjectID parameter
        rc = EmptyString(O_ID)
        ' Non-empty O_ID is sent and returned at 17; an empty one is output-only and filled from
        ' the procedure.
        If rc = 0 Then
            m_DB.SetParameterByNumber(17, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(17, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(17, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(14, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Both Identifier (14) and O_ID (17) are copied back only on success, then the helper
        ' disconnects.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(14)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(17)

            'Disconnect
            m_DB.Disconnect()

            'Return
            ThumbnailInsert = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Thumbnail variant of InsertB_ID: the same 17-argument layout as ThumbnailInsert, calling
    ''' ObjectsThumbnailInsertB_ID with B_ID as text in argument 7 instead of bytes.
    ''' </summary>
    Public Function ThumbnailInsertB_ID(ByRef D_ID As String, _
                                    ByRef R_ID As String, _
                                    ByRef F_ID As String, _
                                    ByRef FI_ID As String, _
                                    ByRef B_ID As String, _
                                    ByRef ObjectTypeCode As String, _
                                    ByRef ImportTypeCode As String, _
                                    ByRef ImportMethodCode As String, _
                                    ByRef CompressionCode As String, _
                                    ByRef ObjectFormatCode As String, _
                                    ByRef DisplayRotation As Integer, _
                                    ByRef Identifier As String, _
                                    ByRef Full_O_ID As String, _
                                    ByRef ThumbnailType_ID As String, _
                                    ByRef O_ID As String) As Object
        Dim rc As Integer

        ThumbnailInsertB_ID = 1 'Assume error
        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsThumbnailInsertB_ID(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, D_ID, 128, "")
        m_DB.SetParameterByNumber(4, R_ID, 128, "")
        m_DB.SetParameterByNumber(5, F_ID, 128, "")
        m_DB.SetParameterByNumber(6, FI_ID, 128, "")
        ' Text, not bytes, goes into argument 7 here.
        m_DB.SetParameterByNumber(7, B_ID, 128, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(11, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(12, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(13, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(14, Identifier, 128, "")
        m_DB.SetParameterByNumber(15, Full_O_ID, 128, "")
        m_DB.SetParameterByNumber(16, ThumbnailType_ID, 128, "")

        ' Set Optional ObjectID parameter
        rc = EmptyString(O_ID)
        ' Optional O_ID handling at 17, the same as ThumbnailInsert.
        If rc = 0 Then
            m_DB.SetParameterByNumber(17, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(17, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(17, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(14, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' On failure the caller's Identifier and O_ID stay unchanged; on success they are read
        ' from 14 and 17.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(14)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(17)

            'Disconnect
            m_DB.Disconnect()

            'Return
            ThumbnailInsertB_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Adds an object through ObjectsInsertLl without the D_ID, R_ID, F_ID and FI_ID arguments, so
    ''' everything after the user name moves down by four: bytes at 3, Identifier at 11, coordinates
    ''' at 14 and 15, parent at 16 and the optional O_ID at 17.
    ''' </summary>
    Public Function InsertLl(ByRef Blob() As Byte, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String, _
                                ByRef O_ID As String) As Object

        Dim rc As Integer

        InsertLl = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' No connection means no query; the result stays 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsInsertLl(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        ' Bytes go in argument 3 here, right after the site and user name.
        m_DB.SetImageParameterByNumber(3, Blob, "")
        m_DB.SetParameterByNumber(4, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(5, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(6, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(7, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(8, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(10, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(11, Identifier, 128, "")
        m_DB.SetParameterByNumber(12, Description, 128, "")
        m_DB.SetParameterByNumber(13, Narrative, 128, "")
        ' Same Decimal-then-text conversion of the coordinates as Insert, so a non-numeric
        ' Latitude or Longitude throws before execution.
        m_DB.SetParameterByNumber(14, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(15, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(16, Parent_O_ID, 128, "")

        'Set Optional ObjectID parameter
        rc = EmptyString(O_ID)
        ' Non-empty O_ID is sent and returned at 17; an empty one is output-only.
        If rc = 0 Then
            m_DB.SetParameterByNumber(17, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(17, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(17, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(11, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Identifier is read back from 11 and O_ID from 17 only when execution returns 0.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(11)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(17)

            'Disconnect
            m_DB.Disconnect()

            'Return
            InsertLl = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Binds exactly the same 17 arguments as InsertLl and differs only in calling
    ''' ObjectsInsertLlNoSecurity, so any change to the argument list has to be made in both
    ''' methods.
    ''' </summary>
    Public Function InsertLlNoSecurity(ByRef Blob() As Byte, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String, _
                                ByRef O_ID As String) As Object

        Dim rc As Integer

        InsertLlNoSecurity = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' A failed connect returns 1 without touching the arguments.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsInsertLlNoSecurity(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        ' Bytes at 3, matching InsertLl.
        m_DB.SetImageParameterByNumber(3, Blob, "")
        m_DB.SetParameterByNumber(4, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(5, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(6, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(7, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(8, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(10, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(11, Identifier, 128, "")
        m_DB.SetParameterByNumber(12, Description, 128, "")
        m_DB.SetParameterByNumber(13, Narrative, 128, "")
        m_DB.SetParameterByNumber(14, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(15, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(16, Parent_O_ID, 128, "")

        'Set Optional ObjectID parameter
        rc = EmptyString(O_ID)
        ' Optional O_ID at 17, handled as in InsertLl.
        If rc = 0 Then
            m_DB.SetParameterByNumber(17, O_ID, 128, "")
            m_DB.SetParameterInOutByNumber(17, 2048, "")
        Else
            m_DB.SetParameterOutByNumber(17, 2048, "")
        End If

        'Set parameter for returned Identifier
        m_DB.SetParameterInOutByNumber(11, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Success copies Identifier from 11 and O_ID from 17 back to the caller before
        ' disconnecting.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned Identifier
            Identifier = m_DB.GetParameterByNumber(11)
            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(17)

            'Disconnect
            m_DB.Disconnect()

            'Return
            InsertLlNoSecurity = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends new bytes for object O_ID to ObjectsReplace. Unlike the insert methods it sends
    ''' neither site nor user name and reads nothing back; the result is 0 only when execution
    ''' succeeds.
    ''' </summary>
    Public Function Replace(ByRef Blob() As Byte, ByRef O_ID As String) As Object
        Dim rc As Integer

        Replace = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 at once if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsReplace(?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")
        ' The ID is argument 1 and the bytes argument 2, matching the two placeholders after the
        ' return placeholder.
        m_DB.SetImageParameterByNumber(2, Blob, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' No output argument is read on either branch; only rc decides the result.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            Replace = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends changed descriptive fields for object O_ID to ObjectsUpdate with 20 arguments. O_ID
    ''' sits at 3, ahead of the other IDs, and there are no bytes, no optional ID and no outputs, so
    ''' success depends only on ExecuteQuery returning 0.
    ''' </summary>
    Public Function Update(ByRef O_ID As String, _
                                ByRef D_ID As String, _
                                ByRef R_ID As String, _
                                ByRef F_ID As String, _
                                ByRef FI_ID As String, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String) As Object

        Dim rc As Integer

        Update = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsUpdate(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        ' O_ID comes right after the site and user name here, while the insert methods place it
        ' last.
        m_DB.SetParameterByNumber(3, O_ID, 128, "")
        m_DB.SetParameterByNumber(4, D_ID, 128, "")
        m_DB.SetParameterByNumber(5, R_ID, 128, "")
        m_DB.SetParameterByNumber(6, F_ID, 128, "")
        m_DB.SetParameterByNumber(7, FI_ID, 128, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(11, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(12, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(13, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(14, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(15, Identifier, 128, "")
        m_DB.SetParameterByNumber(16, Description, 128, "")
        m_DB.SetParameterByNumber(17, Narrative, 128, "")
        ' Coordinates use the same Decimal conversion as Insert; Nothing is sent as "0" and
        ' non-numeric text throws before execution.
        m_DB.SetParameterByNumber(18, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(19, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(20, Parent_O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Nothing is read back; the caller's arguments are never changed by this method.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            Update = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same 20 arguments in the same order as Update, sent to ObjectsUpdateAll; if either list
    ''' changes, the other has to be kept in step.
    ''' </summary>
    Public Function UpdateAll(ByRef O_ID As String, _
                                ByRef D_ID As String, _
                                ByRef R_ID As String, _
                                ByRef F_ID As String, _
                                ByRef FI_ID As String, _
                                ByRef ObjectTypeCode As String, _
                                ByRef ObjectStatusCode As String, _
                                ByRef ImportTypeCode As String, _
                                ByRef ImportMethodCode As String, _
                                ByRef CompressionCode As String, _
                                ByRef ObjectFormatCode As String, _
                                ByRef DisplayRotation As Integer, _
                                ByRef Identifier As String, _
                                ByRef Description As String, _
                                ByRef Narrative As String, _
                                ByRef Latitude As Object, _
                                ByRef Longitude As Object, _
                                ByRef Parent_O_ID As String) As Object

        Dim rc As Integer

        UpdateAll = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 without any other work when the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsUpdateAll(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        ' O_ID at 3, the same position as in Update.
        m_DB.SetParameterByNumber(3, O_ID, 128, "")
        m_DB.SetParameterByNumber(4, D_ID, 128, "")
        m_DB.SetParameterByNumber(5, R_ID, 128, "")
        m_DB.SetParameterByNumber(6, F_ID, 128, "")
        m_DB.SetParameterByNumber(7, FI_ID, 128, "")
        m_DB.SetParameterByNumber(8, ObjectTypeCode, 128, "")
        m_DB.SetParameterByNumber(9, ObjectStatusCode, 128, "")
        m_DB.SetParameterByNumber(10, ImportTypeCode, 128, "")
        m_DB.SetParameterByNumber(11, ImportMethodCode, 128, "")
        m_DB.SetParameterByNumber(12, CompressionCode, 128, "")
        m_DB.SetParameterByNumber(13, ObjectFormatCode, 128, "")
        m_DB.SetParameterByNumber(14, CStr(DisplayRotation), 128, "")
        m_DB.SetParameterByNumber(15, Identifier, 128, "")
        m_DB.SetParameterByNumber(16, Description, 128, "")
        m_DB.SetParameterByNumber(17, Narrative, 128, "")
        m_DB.SetParameterByNumber(18, CStr(CDec(Latitude)), 128, "")
        m_DB.SetParameterByNumber(19, CStr(CDec(Longitude)), 128, "")
        m_DB.SetParameterByNumber(20, Parent_O_ID, 128, "")


        'Execute
        rc = m_DB.ExecuteQuery()
        ' Only rc decides the result; no outputs are read.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            UpdateAll = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends O_ID and B_ID to ObjectsUpdateBID as arguments 1 and 2, with no site or user name and
    ''' no outputs.
    ''' </summary>
    Public Function UpdateBID(ByRef O_ID As String, _
                                ByRef B_ID As String) As Object

        Dim rc As Integer

        UpdateBID = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsUpdateBID(?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")
        m_DB.SetParameterByNumber(2, B_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' The result is 0 only when execution succeeds; nothing is returned through the arguments.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            UpdateBID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends site, user name and O_ID to ObjectsDelete; nothing is read back, so the result only
    ''' tells whether the call ran.
    ''' </summary>
    Public Function Delete(ByRef O_ID As String) As Object
        Dim rc As Integer

        Delete = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsDelete(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Failure after connecting still disconnects before returning 1.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            Delete = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Like Delete but calls ObjectsDeleteEx with a fourth argument, Deleted, sent as decimal text,
    ''' e.g. 1 becomes "1". Although Deleted is ByRef, it is only read, never written back.
    ''' </summary>
    Public Function DeleteEx(ByRef O_ID As String, _
                             ByRef Deleted As Integer) As Object
        Dim rc As Integer

        DeleteEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsDeleteEx(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")
        ' The integer flag is turned into text like every other scalar argument.
        m_DB.SetParameterByNumber(4, CStr(Deleted), 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' No outputs; only execution success matters.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            DeleteEx = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Runs ObjectsRetrieve for one O_ID and returns its result rows. Column names go into Columns,
    ''' every cell into the flat Data array row by row, and the bytes of the column named Blob into
    ''' Images, one entry per row, with the marker text BLOB in that cell of Data. NumRows gives the
    ''' count of rows copied.
    ''' </summary>
    Public Function Retrieve(ByRef O_ID As String, _
                                ByRef Columns() As String, _
                                ByRef Data() As String, _
                                ByRef Images() As Object, _
                                ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint


        Retrieve = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with Columns, Data, Images and NumRows untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieve(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        ' This call text has no return placeholder, so numbering starts at 0: site at 0, user name
        ' at 1, O_ID at 2.
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        m_DB.SetParameterByNumber(2, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        ' RetrieveQuery is used instead of ExecuteQuery because this procedure's rows are walked
        ' afterwards with GetNext.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            ' ReDim Columns(numColumns) gives indices 0 to numColumns, so the array holds one slot
            ' past the last name and that slot stays Nothing.
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                ' The column whose name equals "Blob" is remembered as the image column used in
                ' the row loop below.
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' A first GetNext before the loop positions on the first row; if the result set is
            ' empty, done is already True, the loop body never runs, NumRows stays 0, and Data and
            ' Images keep whatever the caller passed in.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Images is grown before the row is read so Images(NumRows) exists; e.g. at the
                ' third row, NumRows 2, it is resized to indices 0 to 3 with earlier entries kept.
                ReDim Preserve Images(NumRows + 1)
                ' Data grows by one row of cells each pass, with Preserve keeping earlier rows;
                ' with 4 columns, the second row (NumRows 1) resizes it to 0..8 and fills cells 4
                ' to 7.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        ' The cell for row r, column c lives at r * numColumns + c; the image
                        ' column's cell holds the marker text BLOB while the bytes go to
                        ' Images(r).
                        Data(NumRows * numColumns + i) = "BLOB"
                        ' A failure reading the bytes ends the whole call with 1, even though
                        ' earlier rows were already copied into the caller's arrays and NumRows
                        ' counts them.
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        ' Every other column is stored as the text GetColumnByNumber returns.
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                ' NumRows is advanced only after a full row is copied, so after a mid-row failure
                ' it counts completed rows only.
                NumRows = NumRows + 1
                ' Fetching the next row at the end of the pass sets done for the loop test; a
                ' fetch error returns 1 after disconnecting.
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            Retrieve = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reads rows, column names and Blob images exactly as Retrieve does, against ObjectsRetrieveS;
    ''' the two methods differ only in the procedure name.
    ''' </summary>
    Public Function RetrieveS(ByRef O_ID As String, _
    ByRef Columns() As String, _
    ByRef Data() As String, _
    ByRef Images() As Object, _
    ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint

        RetrieveS = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with the output arrays untouched if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveS(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        ' No return placeholder, so the three arguments are numbered 0 to 2.
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        m_DB.SetParameterByNumber(2, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            ' Columns ends up with numColumns + 1 slots, the last one unset.
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' With no rows, done is True here, NumRows stays 0 and Data and Images are not
            ' resized.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ReDim Preserve Images(NumRows + 1)
                ' Row r's cells fill r * numColumns through r * numColumns + numColumns - 1.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        Data(NumRows * numColumns + i) = "BLOB"
                        ' Bytes for the image column go to Images(NumRows); the Data cell holds
                        ' BLOB.
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                ' NumRows counts only rows that were copied in full.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveS = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same row, column and image reading as Retrieve, against ObjectsRetrieveSF, with one more
    ''' argument: Top_R_ID goes in at 2 ahead of O_ID at 3.
    ''' </summary>
    Public Function RetrieveSF(ByRef Top_R_ID As String, _
                           ByRef O_ID As String, _
                           ByRef Columns() As String, _
                           ByRef Data() As String, _
                           ByRef Images() As Object, _
                           ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint

        RetrieveSF = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 at once if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveSF(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' Argument order site, user name, Top_R_ID, O_ID matches the four placeholders, numbered
        ' from 0.
        m_DB.SetParameterByNumber(2, Top_R_ID, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                ' The matching column index is kept for the row loop; cells in that column become
                ' BLOB in Data.
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' An empty result leaves NumRows 0 and does not touch Data or Images.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ReDim Preserve Images(NumRows + 1)
                ' Data is resized to (NumRows + 1) * numColumns so the new row's cells exist
                ' before they are written.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        Data(NumRows * numColumns + i) = "BLOB"
                        ' Failing to read one image ends the call with 1 after disconnecting.
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveSF = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same row, column and image reading as Retrieve, with the same three arguments, against
    ''' ObjectsRetrieveD.
    ''' </summary>
    Public Function RetrieveD(ByRef O_ID As String, _
                        ByRef Columns() As String, _
                        ByRef Data() As String, _
                        ByRef Images() As Object, _
                        ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint

        RetrieveD = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure leaves all outputs as passed and returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveD(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        ' Arguments numbered 0 to 2 because the call text has no return placeholder.
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        m_DB.SetParameterByNumber(2, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                ' This column's values are read as bytes rather than text in the loop below.
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' An empty result skips the loop, so NumRows stays 0.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ReDim Preserve Images(NumRows + 1)
                ' Preserve keeps rows already copied while adding room for one more.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        Data(NumRows * numColumns + i) = "BLOB"
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                ' Count advances once per completed row.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveD = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns the text rows ObjectsRetrieveViewsSR gives for one FI_ID. There is no image handling
    ''' here: every column, including one named Blob, is read as text into Data, and no Images
    ''' argument exists.
    ''' </summary>
    Public Function RetrieveViewsSR(ByRef FI_ID As String, _
                                    ByRef Columns() As String, _
                                    ByRef Data() As String, _
                                    ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveViewsSR = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 without touching Columns, Data or NumRows if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveViewsSR(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' FI_ID, not O_ID, is the third argument at position 2.
        m_DB.SetParameterByNumber(2, FI_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ' Columns has one slot more than the column count; the last stays Nothing.
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' With no rows, done is True at once and Data is never resized.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' With 3 columns, the row at NumRows 2 resizes Data to 0..9 and fills cells 6, 7
                ' and 8.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                ' NumRows is raised after the row's cells are all written.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveViewsSR = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns text rows from ObjectsRetrieveRecordViewsSR for a D_ID and R_ID pair, laid out in
    ''' Data the same flat way as the other text-only retrieve methods.
    ''' </summary>
    Public Function RetrieveRecordViewsSR(ByRef D_ID As String, _
                                            ByRef R_ID As String, _
                                            ByRef Columns() As String, _
                                            ByRef Data() As String, _
                                            ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveRecordViewsSR = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with outputs untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveRecordViewsSR(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' D_ID at 2 and R_ID at 3, after site and user name, numbered from 0.
        m_DB.SetParameterByNumber(2, D_ID, 128, "")
        m_DB.SetParameterByNumber(3, R_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' An empty result gives NumRows 0 and leaves Data as passed.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Data grows one row of numColumns cells per pass.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                ' Counts completed rows only.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveRecordViewsSR = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and row reading as RetrieveRecordViewsSR, but the procedure called is
    ''' ObjectsRetrieveRecViewsSRF, whose name does not match this method's name word for word.
    ''' </summary>
    Public Function RetrieveRecordViewsSRF(ByRef D_ID As String, _
                                           ByRef R_ID As String, _
                                           ByRef Columns() As String, _
                                           ByRef Data() As String, _
                                           ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveRecordViewsSRF = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveRecViewsSRF(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' D_ID and R_ID go in at 2 and 3.
        m_DB.SetParameterByNumber(2, D_ID, 128, "")
        m_DB.SetParameterByNumber(3, R_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' No rows means no loop pass and NumRows 0.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Row r starts at cell r * numColumns.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveRecordViewsSRF = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and row reading as RetrieveRecordViewsSR, calling ObjectsRetrieveRecordViews;
    ''' the trailing V of the method name is not part of the procedure name.
    ''' </summary>
    Public Function RetrieveRecordViewsV(ByRef D_ID As String, _
                                            ByRef R_ID As String, _
                                            ByRef Columns() As String, _
                                            ByRef Data() As String, _
                                            ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveRecordViewsV = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveRecordViews(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        m_DB.SetParameterByNumber(2, D_ID, 128, "")
        m_DB.SetParameterByNumber(3, R_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' An empty result set leaves Data as passed and NumRows 0.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Data grows to hold the new row before its cells are written.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveRecordViewsV = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and text-only row reading as RetrieveRecordViewsSR, against
    ''' ObjectsRetrieveCaptureViewsSR.
    ''' </summary>
    Public Function RetrieveCaptureViewsSR(ByRef D_ID As String, _
                                            ByRef R_ID As String, _
                                            ByRef Columns() As String, _
                                            ByRef Data() As String, _
                                            ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveCaptureViewsSR = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with nothing copied when the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveCaptureViewsSR(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        m_DB.SetParameterByNumber(2, D_ID, 128, "")
        m_DB.SetParameterByNumber(3, R_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' With no rows the loop is skipped and NumRows stays 0.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Each pass adds one row of numColumns cells to Data.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveCaptureViewsSR = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reads thumbnail rows for Full_O_ID from ObjectsThumbnailRetFullOID with the same row, column
    ''' and image handling as Retrieve: the Blob column's bytes go to Images per row and its Data
    ''' cell reads BLOB.
    ''' </summary>
    Public Function ThumbnailRetrieveFullOID(ByRef Full_O_ID As String, _
                                             ByRef Columns() As String, _
                                             ByRef Data() As String, _
                                             ByRef Images() As Object, _
                                             ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint

        ThumbnailRetrieveFullOID = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with all outputs untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsThumbnailRetFullOID(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' Full_O_ID takes the third position, numbered 2.
        m_DB.SetParameterByNumber(2, Full_O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                ' The matched index selects which column is read as bytes in each row.
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' An empty result leaves NumRows 0 and Data and Images as passed.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Images is sized one past NumRows so the current row's entry exists.
                ReDim Preserve Images(NumRows + 1)
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        Data(NumRows * numColumns + i) = "BLOB"
                        ' A byte-read failure returns 1 after disconnecting, with earlier rows
                        ' already copied.
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            ThumbnailRetrieveFullOID = 0
            Exit Function
        End If
    End Function

    'Return 0 if not empty
    Private Function EmptyString(ByRef Value As String) As Integer
        ' Starts at 1 so Nothing and "" are reported as empty; callers compare the Integer result
        ' with 0 rather than using a Boolean.
        EmptyString = 1
        If String.IsNullOrEmpty(Value) Then
            Exit Function
        End If

        'Check length
        If Len(Value) > 0 Then
            ' Any value reaching this test has passed IsNullOrEmpty, so its length is at least 1
            ' and the result becomes 0; e.g. a single space counts as not empty.
            EmptyString = 0
            Exit Function
        End If

    End Function

    'Return True if the name holds only letters, digits, underscores and dots
    Private Function ValidProcName(ByVal Name As String) As Boolean
        ' An empty or Nothing name fails, so no call string is ever built without a procedure
        ' name.
        If String.IsNullOrEmpty(Name) Then
            Return False
        End If

        For Each ch As Char In Name
            ' Char.IsLetterOrDigit accepts Unicode letters and digits as well as ASCII; e.g.
            ' "dbo.GetRows_2" passes, while "Get Rows" fails on the space and "a;b" on the
            ' semicolon.
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c) Then
                Return False
            End If
        Next

        ' Reached only when every character passed, so any other character returns False on its
        ' first occurrence.
        Return True
    End Function

    ''' <summary>
    ''' Looks up the R_ID for one O_ID through ObjectsRetrieveR_ID: O_ID is sent at 1 and argument 2
    ''' is output-only. R_ID is written only on success.
    ''' </summary>
    Public Function RetrieveR_ID(ByRef O_ID As String, _
                                     ByRef R_ID As String) As Object

        Dim rc As Integer

        RetrieveR_ID = 1 ' Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 and leaves R_ID as passed.
        If rc Then
            Exit Function
        End If

        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveR_ID(?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")
        ' Marking 2 as output without binding a value first means the caller's R_ID is never sent.
        m_DB.SetParameterOutByNumber(2, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' On failure R_ID keeps the caller's value; on success it becomes the text returned at 2.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned R_ID
            R_ID = m_DB.GetParameterByNumber(2)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveR_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Looks up both R_ID and D_ID for one O_ID through ObjectsRetrieveR_ID_D_ID, reading outputs 2
    ''' and 3.
    ''' </summary>
    Public Function RetrieveR_ID_D_ID(ByRef O_ID As String, _
                                     ByRef R_ID As String, _
                                     ByRef D_ID As String) As Object

        Dim rc As Integer

        RetrieveR_ID_D_ID = 1 ' Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with neither output changed if the connect fails.
        If rc Then
            Exit Function
        End If

        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveR_ID_D_ID(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")
        m_DB.SetParameterOutByNumber(2, 2048, "")
        ' Both IDs are output-only, so the caller's values are not sent.
        m_DB.SetParameterOutByNumber(3, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned R_ID
            R_ID = m_DB.GetParameterByNumber(2)
            ' D_ID is read from 3 right after R_ID from 2, and neither is assigned on failure.
            D_ID = m_DB.GetParameterByNumber(3)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveR_ID_D_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends a state number and top D_ID to ObjectsRetrieveByState and receives a new state and an
    ''' object ID. CurrentState is sent as text, e.g. 5 as "5"; NewState and O_ID are only written
    ''' when execution succeeds.
    ''' </summary>
    Public Function RetrieveByState(ByVal CurrentState As Integer, _
                                    ByRef Top_D_ID As String, _
                                    ByRef NewState As Integer, _
                                    ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByState = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with NewState and O_ID unchanged.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveByState(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' Arguments 3 and 4 are output-only: 3 brings back the state, 4 the object ID.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' Only text that IsNumeric accepts is converted: "7" gives NewState 7, while an
                ' empty or Nothing result goes to the Else branch and gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same two inputs and two outputs as RetrieveByState, including the numeric check on the
    ''' returned state, but calls ObjectsRetByFaceFrontState.
    ''' </summary>
    Public Function RetrieveByFaceState(ByVal CurrentState As Integer, _
                                        ByRef Top_D_ID As String, _
                                        ByRef NewState As Integer, _
                                        ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFaceState = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with outputs untouched if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetByFaceFrontState(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' The state returns at 3 and the object ID at 4.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' "12" gives 12; empty or non-numeric text leaves the Else branch to set 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFaceState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends only CurrentState to ObjectsRetMByFaceFrontState and gets three outputs: the new state
    ''' at 2, O_ID at 3 and Top_D_ID at 4. Unlike RetrieveByFaceState, Top_D_ID is an output here
    ''' and its ByRef argument sits last in the signature.
    ''' </summary>
    Public Function RetrieveByFaceStateMulti(ByVal CurrentState As Integer, _
                                                ByRef NewState As Integer, _
                                                ByRef O_ID As String, _
                                                ByRef Top_D_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFaceStateMulti = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with all three outputs unchanged.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetMByFaceFrontState(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        ' With only one input, outputs begin at 2 instead of 3.
        m_DB.SetParameterOutByNumber(2, 2048, "")
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(2)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' A numeric result such as "4" gives 4; anything else gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(3)
            ' Top_D_ID is overwritten with the procedure's value, replacing whatever the caller
            ' held.
            Top_D_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFaceStateMulti = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns 0 at once without touching the database: NewState becomes 0 and O_ID empty,
    ''' CurrentState is not used and Top_D_ID is left as passed. RetrieveByFPStateEx is the method
    ''' that queries ObjectsRetrieveByFPState.
    ''' </summary>
    Public Function RetrieveByFPState(ByVal CurrentState As Integer, _
                                        ByRef Top_D_ID As String, _
                                        ByRef NewState As Integer, _
                                        ByRef O_ID As String) As Integer

        RetrieveByFPState = 0
        NewState = 0
        O_ID = ""
    End Function

    ''' <summary>
    ''' Queries ObjectsRetrieveByFPState with the state and top D_ID, and receives three outputs:
    ''' the new state at 3, O_ID at 4 and WSQ_O_ID at 5.
    ''' </summary>
    Public Function RetrieveByFPStateEx(ByVal CurrentState As Integer, _
                                        ByRef Top_D_ID As String, _
                                        ByRef NewState As Integer, _
                                        ByRef O_ID As String, _
                                        ByRef WSQ_O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFPStateEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with every output untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveByFPState(?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")
        ' Three output-only arguments follow the two inputs.
        m_DB.SetParameterOutByNumber(5, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' "9" gives 9; empty or non-numeric text gives 0 through the Else branch.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)
            ' The second object ID comes from 5, after O_ID from 4.
            WSQ_O_ID = m_DB.GetParameterByNumber(5)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFPStateEx = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Queries ObjectsRetrieveAllByFPState with the state and top D_ID and receives 21 outputs: the
    ''' new state at 3, then ten pairs, each an O_ID followed by its WSQ-named O_ID, in the order
    ''' RT, RI, RM, RR, RL, LT, LI, LM, LR, LL. The caller's values for the outputs are never sent.
    ''' </summary>
    Public Function RetrieveAllByFPStateEx(ByVal CurrentState As Integer, _
                                                ByRef Top_D_ID As String, _
                                                ByRef NewState As Integer, _
                                                ByRef RT_OID As String, _
                                                ByRef RT_WSQ_OID As String, _
                                                ByRef RI_OID As String, _
                                                ByRef RI_WSQ_OID As String, _
                                                ByRef RM_OID As String, _
                                                ByRef RM_WSQ_OID As String, _
                                                ByRef RR_OID As String, _
                                                ByRef RR_WSQ_OID As String, _
                                                ByRef RL_OID As String, _
                                                ByRef RL_WSQ_OID As String, _
                                                ByRef LT_OID As String, _
                                                ByRef LT_WSQ_OID As String, _
                                                ByRef LI_OID As String, _
                                                ByRef LI_WSQ_OID As String, _
                                                ByRef LM_OID As String, _
                                                ByRef LM_WSQ_OID As String, _
                                                ByRef LR_OID As String, _
                                                ByRef LR_WSQ_OID As String, _
                                                ByRef LL_OID As String, _
                                                ByRef LL_WSQ_OID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveAllByFPStateEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with all 21 outputs unchanged if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveAllByFPState(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' Arguments 3 to 23 are all output-only; the call text has 23 placeholders after the
        ' return placeholder to match.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")
        m_DB.SetParameterOutByNumber(5, 2048, "")
        m_DB.SetParameterOutByNumber(6, 2048, "")
        m_DB.SetParameterOutByNumber(7, 2048, "")
        m_DB.SetParameterOutByNumber(8, 2048, "")
        m_DB.SetParameterOutByNumber(9, 2048, "")
        m_DB.SetParameterOutByNumber(10, 2048, "")
        m_DB.SetParameterOutByNumber(11, 2048, "")
        m_DB.SetParameterOutByNumber(12, 2048, "")
        m_DB.SetParameterOutByNumber(13, 2048, "")
        m_DB.SetParameterOutByNumber(14, 2048, "")
        m_DB.SetParameterOutByNumber(15, 2048, "")
        m_DB.SetParameterOutByNumber(16, 2048, "")
        m_DB.SetParameterOutByNumber(17, 2048, "")
        m_DB.SetParameterOutByNumber(18, 2048, "")
        m_DB.SetParameterOutByNumber(19, 2048, "")
        m_DB.SetParameterOutByNumber(20, 2048, "")
        m_DB.SetParameterOutByNumber(21, 2048, "")
        m_DB.SetParameterOutByNumber(22, 2048, "")
        m_DB.SetParameterOutByNumber(23, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' Same state rule as the other state methods: numeric text is converted, anything
                ' else gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_IDs
            RT_OID = m_DB.GetParameterByNumber(4)
            ' Pair k, counting from 0, sits at 4 + 2k and 5 + 2k; e.g. LT is pair 5, so its two
            ' IDs come from 14 and 15.
            RT_WSQ_OID = m_DB.GetParameterByNumber(5)
            RI_OID = m_DB.GetParameterByNumber(6)
            RI_WSQ_OID = m_DB.GetParameterByNumber(7)
            RM_OID = m_DB.GetParameterByNumber(8)
            RM_WSQ_OID = m_DB.GetParameterByNumber(9)
            RR_OID = m_DB.GetParameterByNumber(10)
            RR_WSQ_OID = m_DB.GetParameterByNumber(11)
            RL_OID = m_DB.GetParameterByNumber(12)
            RL_WSQ_OID = m_DB.GetParameterByNumber(13)
            LT_OID = m_DB.GetParameterByNumber(14)
            LT_WSQ_OID = m_DB.GetParameterByNumber(15)
            LI_OID = m_DB.GetParameterByNumber(16)
            LI_WSQ_OID = m_DB.GetParameterByNumber(17)
            LM_OID = m_DB.GetParameterByNumber(18)
            LM_WSQ_OID = m_DB.GetParameterByNumber(19)
            LR_OID = m_DB.GetParameterByNumber(20)
            LR_WSQ_OID = m_DB.GetParameterByNumber(21)
            LL_OID = m_DB.GetParameterByNumber(22)
            LL_WSQ_OID = m_DB.GetParameterByNumber(23)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveAllByFPStateEx = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same two inputs, two outputs and numeric state check as RetrieveByState, against
    ''' ObjectsRetrieveByFullState.
    ''' </summary>
    Public Function RetrieveByFullState(ByVal CurrentState As Integer, _
                                        ByRef Top_D_ID As String, _
                                        ByRef NewState As Integer, _
                                        ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFullState = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with NewState and O_ID unchanged on connect failure.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveByFullState(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' State returns at 3 and the object ID at 4.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' "2" gives 2; an empty result gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFullState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and state handling as RetrieveByState, calling the procedure named
    ''' ObjectsRetFullUnVerifedBySta exactly as written.
    ''' </summary>
    Public Function RetrieveByFullUnVerifyByState(ByVal CurrentState As Integer, _
                                                  ByRef Top_D_ID As String, _
                                                  ByRef NewState As Integer, _
                                                  ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFullUnVerifyByState = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 and writes no outputs.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetFullUnVerifedBySta(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' Outputs at 3 and 4, as in the other state methods.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' Numeric text is converted, anything else becomes 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFullUnVerifyByState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends site, user name and O_ID to ObjectsVerify; nothing is read back, so the result only
    ''' tells whether execution succeeded.
    ''' </summary>
    Public Function Verify(ByRef O_ID As String) As Object

        Dim rc As Integer

        Verify = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsVerify(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Any execution error still disconnects before returning 1.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else

            'Disconnect
            m_DB.Disconnect()

            'Return
            Verify = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same three arguments as Verify, sent to ObjectsUnVerify, with no outputs.
    ''' </summary>
    Public Function UnVerify(ByRef O_ID As String) As Object
        Dim rc As Integer

        UnVerify = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsUnVerify(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' The result depends only on rc from ExecuteQuery.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else

            'Disconnect
            m_DB.Disconnect()

            'Return
            UnVerify = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same three arguments as Verify, sent to ObjectsReject, with no outputs.
    ''' </summary>
    Public Function Reject(ByRef O_ID As String) As Object
        Dim rc As Integer

        Reject = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 at once on connect failure.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsReject(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Disconnects on both branches; only the success branch sets 0.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else

            'Disconnect
            m_DB.Disconnect()

            'Return
            Reject = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Like Reject but calls ObjectsRejectEx with Reason as a fourth text argument; Reason is ByRef
    ''' yet only read.
    ''' </summary>
    Public Function RejectEx(ByRef O_ID As String, _
                                ByRef Reason As String) As Object
        Dim rc As Integer

        RejectEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRejectEx(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")
        ' The reason text is sent as given; an empty Reason is still bound.
        m_DB.SetParameterByNumber(4, Reason, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' No outputs are read back.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else

            'Disconnect
            m_DB.Disconnect()

            'Return
            RejectEx = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same three arguments as Verify, sent to ObjectsRejectFinal, with no outputs.
    ''' </summary>
    Public Function RejectFinal(ByRef O_ID As String) As Object
        Dim rc As Integer

        RejectFinal = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRejectFinal(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Disconnects before returning on both branches.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else

            'Disconnect
            m_DB.Disconnect()

            'Return
            RejectFinal = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns text rows from ObjectsRetake for one D_ID, with no site or user name; the only
    ''' argument is D_ID at 0, and rows fill Data in the same flat layout as the other text-only
    ''' retrieve methods.
    ''' </summary>
    Public Function RetrieveRetakes(ByRef D_ID As String, _
                                                ByRef Columns() As String, _
                                                ByRef Data() As String, _
                                                ByRef NumRows As Integer) As Integer
        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveRetakes = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with Columns, Data and NumRows untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetake(?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, D_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ' Columns gets one slot beyond the last column name.
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' No rows leaves NumRows 0 and Data as passed.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Data grows by numColumns cells for each row read.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                ' Counts only rows that were fully copied.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveRetakes = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Calls ObjectsRetrieveLargestState with a single output-only argument at 1 and returns its
    ''' text in State; there are no inputs.
    ''' </summary>
    Public Function RetrieveLargestState(ByRef State As String) As Object
        Dim rc As Integer

        RetrieveLargestState = 1 ' Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with State unchanged if the connect fails.
        If rc Then
            Exit Function
        End If

        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveLargestState(?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterOutByNumber(1, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' State is written only on success, as the raw text from argument 1.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            State = m_DB.GetParameterByNumber(1)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveLargestState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Runs a stored procedure named by the caller with O_ID as its only argument and returns its
    ''' rows as text in the same flat layout as the other text-only retrieve methods. The name is
    ''' concatenated into the call text, so it is checked before any connection is made.
    ''' </summary>
    Public Function RetrieveDataByO_ID(ByRef CustomStoredProc As String, _
                                        ByRef O_ID As String, _
                                        ByRef Columns() As String, _
                                        ByRef Data() As String, _
                                        ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveDataByO_ID = 1 'Assume error

        'Reject stored procedure names that are not plain identifiers
        If Not ValidProcName(CustomStoredProc) Then
            ' An invalid name returns 1 before connecting, so there is nothing to disconnect.
            Exit Function
        End If

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure also returns 1 with outputs untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call " & CustomStoredProc & "(?)}")
        ' The call text built above has one placeholder and no return placeholder, so O_ID is
        ' bound at 0.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ' Column names come from whatever the named procedure returns, so their count and
            ' order depend on that procedure.
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' An empty result leaves NumRows 0 and Data as passed.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Row r's cells start at r * numColumns.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveDataByO_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same inputs, outputs and state handling as RetrieveByState, but the procedure name comes
    ''' from StoredProc and is checked by ValidProcName before use.
    ''' </summary>
    Public Function RetrieveByStateCustom(ByVal StoredProc As String, _
                                    ByVal CurrentState As Integer, _
                                    ByRef Top_D_ID As String, _
                                    ByRef NewState As Integer, _
                                    ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByStateCustom = 1 'Assume error

        'Reject stored procedure names that are not plain identifiers
        If Not ValidProcName(StoredProc) Then
            ' A rejected name returns 1 without connecting.
            Exit Function
        End If

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call " & StoredProc & "(?, ?, ?, ?)}")
        ' The built call text has a return placeholder and four argument placeholders, so the
        ' bindings below run from 1 to 4.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' "3" gives 3; any non-numeric result gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByStateCustom = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Asks ObjectsRetrieveBlobSize for the stored size of one object and returns it as text in
    ''' BlobSize. The call text has no return placeholder, so O_ID is at 0 and the output at 1, and
    ''' ExecuteQuery is used because no rows are read.
    ''' </summary>
    Public Function RetrieveBlobSize(ByRef O_ID As String, ByRef BlobSize As String) As Integer
        Dim rc As Integer

        RetrieveBlobSize = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with BlobSize unchanged on connect failure.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsRetrieveBlobSize(?,?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, O_ID, 128, "")
        ' The size comes back through this output-only argument rather than as a result row.
        m_DB.SetParameterOutByNumber(1, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' BlobSize is set only on success and stays text; callers convert it themselves.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned blob size
            BlobSize = m_DB.GetParameterByNumber(1)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveBlobSize = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and state handling as RetrieveByFullUnVerifyByState, calling
    ''' ObjectsRetFullUnVerifedByStaEx.
    ''' </summary>
    Public Function RetrieveByFullUnVerifyByStateEx(ByVal CurrentState As Integer, _
                                                  ByRef Top_D_ID As String, _
                                                  ByRef NewState As Integer, _
                                                  ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveByFullUnVerifyByStateEx = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with outputs unchanged.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetFullUnVerifedByStaEx(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' State returns at 3 and the object ID at 4.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' Numeric text is converted, anything else gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveByFullUnVerifyByStateEx = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reads the verified flag for one O_ID from ObjectsRetrieveVerified, with O_ID at 1 and an
    ''' output-only argument at 2.
    ''' </summary>
    Public Function RetrieveVerified(ByRef O_ID As String, _
                                    ByRef Verified As Integer) As Object

        Dim rc As Integer

        RetrieveVerified = 1 ' Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 and leaves Verified unchanged if the connect fails.
        If rc Then
            Exit Function
        End If

        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveVerified(?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")
        ' The flag comes back as text in argument 2.
        m_DB.SetParameterOutByNumber(2, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' On success the output text is converted with CLng, without the IsNumeric check used by
        ' the state methods: "1" gives 1, while empty or non-numeric text raises a cast exception
        ' out of this method.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get Verified
            Verified = CLng(m_DB.GetParameterByNumber(2))

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveVerified = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same arguments and state handling as RetrieveByState, calling
    ''' ObjectsRetFullRejectFinalBySta.
    ''' </summary>
    Public Function RetrieveFullRejectFinalByState(ByVal CurrentState As Integer, _
                                                ByRef Top_D_ID As String, _
                                                ByRef NewState As Integer, _
                                                ByRef O_ID As String) As Integer

        Dim rc As Integer
        Dim valString As String

        RetrieveFullRejectFinalByState = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetFullRejectFinalBySta(?, ?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, CStr(CurrentState), 128, "")
        m_DB.SetParameterByNumber(2, Top_D_ID, 128, "")
        ' Outputs at 3 and 4, both output-only.
        m_DB.SetParameterOutByNumber(3, 2048, "")
        m_DB.SetParameterOutByNumber(4, 2048, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get returned state
            valString = m_DB.GetParameterByNumber(3)

            'Make sure state is right type
            If IsNumeric(valString) Then
                ' "6" gives 6; empty or non-numeric text gives 0.
                NewState = CLng(valString)
            Else
                NewState = 0  'This is used for a SoftLink, must be set to 0 not -1.
            End If

            'Get returned O_ID
            O_ID = m_DB.GetParameterByNumber(4)

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveFullRejectFinalByState = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same three arguments as Verify, sent to ObjectsRecheckFinal, with no outputs.
    ''' </summary>
    Public Function RecheckFinal(ByRef O_ID As String) As Object
        Dim rc As Integer

        RecheckFinal = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRecheckFinal(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Only rc decides the result; disconnects either way.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            RecheckFinal = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same three arguments as Verify, sent to ObjectsRemoveFinal, with no outputs.
    ''' </summary>
    Public Function RemoveFinal(ByRef O_ID As String) As Object
        Dim rc As Integer

        RemoveFinal = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRemoveFinal(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, m_Site, 128, "")
        m_DB.SetParameterByNumber(2, m_UserName, 128, "")
        m_DB.SetParameterByNumber(3, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Disconnects on both branches before returning.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            RemoveFinal = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reads rows for Full_O_ID from ObjectsThumbnailRetrieveAll with the same row, column and
    ''' image handling as Retrieve: bytes of the Blob column go to Images per row and the Data cell
    ''' reads BLOB.
    ''' </summary>
    Public Function ThumbnailRetrieveAll(ByRef Full_O_ID As String, _
                                             ByRef Columns() As String, _
                                             ByRef Data() As String, _
                                             ByRef Images() As Object, _
                                             ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim imageIndex As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        Dim blob() As Byte ' Used to pass back ThumbPrint

        ThumbnailRetrieveAll = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 with all outputs untouched if the connect fails.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsThumbnailRetrieveAll(?, ?, ?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, m_Site, 128, "")
        m_DB.SetParameterByNumber(1, m_UserName, 128, "")
        ' Full_O_ID at 2, after site and user name, numbered from 0.
        m_DB.SetParameterByNumber(2, Full_O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()

            'Get column names
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
                ' This index picks the column read as bytes in each row.
                If Columns(i) = "Blob" Then
                    imageIndex = i
                End If
            Next i

            'Get data
            NumRows = 0
            ' An empty result skips the loop, leaving NumRows 0.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Images gets room for the current row before it is read.
                ReDim Preserve Images(NumRows + 1)
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    If i = imageIndex Then
                        Data(NumRows * numColumns + i) = "BLOB"
                        ' A failed byte read returns 1 after disconnecting, with earlier rows
                        ' already copied.
                        rc = m_DB.GetImageByNumber(i, blob)
                        If rc Then
                            m_DB.Disconnect()
                            Exit Function
                        End If

                        Images(NumRows) = blob
                    Else
                        Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                    End If
                Next i

                ' NumRows reflects completed rows only.
                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            ThumbnailRetrieveAll = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns text rows from ObjectFacePositionRetBy_O_ID for one O_ID, with no site or user name
    ''' and no image handling; rows fill Data in the usual flat layout.
    ''' </summary>
    Public Function FacePositionRetrieveBy_O_ID(ByRef O_ID As String, _
                                               ByRef Columns() As String, _
                                               ByRef Data() As String, _
                                               ByRef NumRows As Integer) As Integer

        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        FacePositionRetrieveBy_O_ID = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1 with outputs untouched.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectFacePositionRetBy_O_ID(?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count
            numColumns = m_DB.ColumnCount()
            ' Columns gets one slot more than the column count.
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i
            ' NumRows is reset before the first fetch so an empty result reports 0.
            NumRows = 0

            'Get data
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Each row adds numColumns cells to Data.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            FacePositionRetrieveBy_O_ID = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Returns text rows from ObjectsRetrieveFieldInfo for one O_ID. Unlike the other row-returning
    ''' methods, its call text has a return placeholder, so O_ID is bound at 1, yet rows are still
    ''' read through RetrieveQuery and GetNext.
    ''' </summary>
    Public Function RetrieveFieldInfo(ByRef O_ID As String, _
                                     ByRef Columns() As String, _
                                     ByRef Data() As String, _
                                     ByRef NumRows As Integer) As Integer
        Dim rc As Integer
        Dim i As Integer
        Dim done As Boolean
        Dim numColumns As Integer

        RetrieveFieldInfo = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Returns 1 if the helper cannot connect.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{? = call ObjectsRetrieveFieldInfo(?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(1, O_ID, 128, "")

        'Execute
        rc = m_DB.RetrieveQuery()
        ' The return placeholder is never read; only rc and the rows matter.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Get column count and column names
            numColumns = m_DB.ColumnCount()
            ReDim Columns(numColumns)
            For i = 0 To numColumns - 1
                Columns(i) = m_DB.GetColumnName(i)
            Next i

            'Get data
            NumRows = 0
            ' An empty result leaves NumRows 0 and Data as passed.
            rc = m_DB.GetNext(done)
            If rc Then
                m_DB.Disconnect()
                Exit Function
            End If
            Do While Not done
                ' Row r's cells go at r * numColumns through r * numColumns + numColumns - 1.
                ReDim Preserve Data((NumRows + 1) * numColumns)
                For i = 0 To numColumns - 1
                    Data(NumRows * numColumns + i) = m_DB.GetColumnByNumber(i)
                Next i

                NumRows = NumRows + 1
                rc = m_DB.GetNext(done)
                If rc Then
                    m_DB.Disconnect()
                    Exit Function
                End If
            Loop

            'Disconnect
            m_DB.Disconnect()

            'Return
            RetrieveFieldInfo = 0
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends O_ID to ObjectsPhysicalDelete with no site or user name. The call text has no return
    ''' placeholder, so O_ID is bound at 0, and ExecuteQuery runs it because no rows are read.
    ''' </summary>
    Public Function PhysicalDelete(ByRef O_ID As String) As Object
        Dim rc As Integer

        PhysicalDelete = 1 'Assume error

        'Connect to database
        rc = m_DB.Connect(m_DSN, m_DBUserName, m_DBPassword)
        ' Connect failure returns 1.
        If rc Then
            Exit Function
        End If
        'Create query
        rc = m_DB.OpenQuery("{call ObjectsPhysicalDelete(?)}")
        If rc Then
            m_DB.Disconnect()
            Exit Function
        End If

        'Set parameters
        m_DB.SetParameterByNumber(0, O_ID, 128, "")

        'Execute
        rc = m_DB.ExecuteQuery()
        ' Nothing is read back; success means only that execution returned 0.
        If rc Then
            m_DB.Disconnect()
            Exit Function
        Else
            'Disconnect
            m_DB.Disconnect()

            'Return
            PhysicalDelete = 0
            Exit Function
        End If
    End Function

End Class
