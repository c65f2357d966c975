' Runs an unattended loop: on each timer tick it asks a configurable stored procedure for the next
' record after the saved state number. It then fetches that record's image through clsPMObjectDB,
' extracts a template with R1Functions and stores it through ROC_SMT_ImportTemplate_Upgrade. Load
' reads the INI settings and the state file from the current directory, then starts the timer.
' Each tick stops the timer, calls ProcessNextRecord and restarts it, using the configured
' interval after success and 60 seconds after failure. m_currentRecord is advanced and written to
' the .sta file, with the previous copy kept as .bak, only when a record is stored or judged
' unusable, so any other failed record is retried. Status lines go to a six-line rolling text box
' through WriteMessage.
Imports System.IO
Imports System.Data.SqlClient

Public Class frmMain
    ''' <summary>
    ''' Fourth stored procedure argument and shown in the window title; it is -1 only until the
    ''' config is read, and at least 0 after that.
    ''' </summary>
    Private m_modulus As Integer
    ''' <summary>
    ''' Third stored procedure argument; the config value is clamped to at least 1.
    ''' </summary>
    Private m_importProcessCount As Integer
    ''' <summary>
    ''' Last record number handled. It is sent as the first stored procedure argument and saved to
    ''' the state file, so a restart resumes after it.
    ''' </summary>
    Private m_currentRecord As Long
    Private Const ConfigFileName As String = "R1SmtUpgradeUtility.ini"
    Private Const StateFileName As String = "R1SmtUpgradeUtility.sta"
    Private Const StateBackupFileName As String = "R1SmtUpgradeUtility.bak"
    Private m_timerInterval As Integer ' read from config file

    Private m_storedProc As String
    Private m_ObjectDB As clsPMObjectDB

    Private m_DSN As String
    Private m_DBServer As String
    Private m_DBUsername As String
    Private m_DBPassword As String
    Private m_site As String
    Private m_userName As String
    Private m_D_ID As String
    Private m_showImage As Integer

    ''' <summary>
    ''' Buffer length given to R1Function_GetLastError; the padding loops run 0 To ERR_MSG_SIZE, so
    ''' they build 256 spaces.
    ''' </summary>
    Private Const ERR_MSG_SIZE = 255

    ' msg stuff to display status on screen
    Private m_statusMessage_1 As String = ""
    Private m_statusMessage_2 As String = ""
    Private m_statusMessage_3 As String = ""
    Private m_statusMessage_4 As String = ""
    Private m_statusMessage_5 As String = ""
    Private m_statusMessage_6 As String = ""

    ''' <summary>
    ''' First argument of SmtEnrollLogError, sent with every logged error from this import.
    ''' </summary>
    Private Const SMT_TYPE_R1 = 1
    ''' <summary>
    ''' Defaults are set before the config is read, so any key missing from the INI still has a
    ''' value. If initialization throws, the error is shown and the timer is never enabled, so no
    ''' records are processed.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_DSN = "Mugshot"
        m_DBServer = "localhost"
        m_DBUsername = ""
        m_DBPassword = ""
        m_showImage = 0
        m_site = ""
        m_userName = ""
        m_timerInterval = 1000
        m_modulus = -1
        m_importProcessCount = 1

        Try
            m_ObjectDB = New clsPMObjectDB
            'initialize the biokey function 
            Call R1Functions.R1Function_Initialize()

            ReadConfiguration()
            ' Sets m_currentRecord to the saved number, to 0 for a new state file, or to -1 if
            ' even that cannot be written.
            ReadStateFile(m_currentRecord)

            WriteMessage("Initialization complete.")
            Timer.Interval = m_timerInterval
            Timer.Enabled = True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Me.WriteMessage(ex.Message)
        End Try

        ' Shows -1 here if the config was never read.
        Me.Text = Me.Text & " Mod:" & m_modulus.ToString
    End Sub

    Private Sub ReadConfiguration()
        ' Paths come from the process's current directory, so the INI, .sta and .bak files must
        ' sit in the working directory.
        Dim startupPath As String = System.IO.Directory.GetCurrentDirectory()
        startupPath = startupPath & "\"

        Dim FileName As String = startupPath + ConfigFileName
        Dim config As New IniFile(FileName)

        ' Values below the minimum are clamped: an Interval of 0 becomes 1 ms, a Modulus of -3
        ' becomes 0, and an ImportProcessCount of 0 becomes 1.
        m_timerInterval = config.GetInteger("Settings", "Interval", 1000)
        If m_timerInterval < 1 Then
            m_timerInterval = 1
        End If

        m_modulus = config.GetInteger("Settings", "Modulus", 0)
        If m_modulus < 0 Then
            m_modulus = 0
        End If


        m_importProcessCount = config.GetInteger("Settings", "ImportProcessCount", 1)
        If m_importProcessCount < 1 Then
            m_importProcessCount = 1
        End If


        m_site = config.GetString("Settings", "Site", "")
        m_DBServer = config.GetString("Settings", "DBServer", "localhost")
        m_DBUsername = config.GetString("Settings", "DBUser", "")
        m_DBPassword = config.GetString("Settings", "DBPassword", "")
        m_userName = config.GetString("Settings", "User", "")

        ' StoredProcedure and D_ID default to empty. ProcessNextRecord then stops on every tick
        ' with a message and returns False, so polling falls back to 60 seconds.
        m_storedProc = config.GetString("Settings", "StoredProcedure", "")
        m_D_ID = config.GetString("Settings", "D_ID", "")
        m_showImage = config.GetInteger("Settings", "ShowImage", 0)

    End Sub

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick

        ' Disabling the timer first keeps a slow record from overlapping the next tick.
        Timer.Enabled = False
        Dim success As Boolean = False
        ' An error that escapes the record is shown and counts as a failure, so the timer still
        ' starts again below.
        Try
            success = Me.ProcessNextRecord()
        Catch ex As Exception
            WriteMessage(ex.Message)
        End Try
        If success = True Then
            Timer.Interval = m_timerInterval
        Else
            ' One-minute backoff after any failure, including missing settings and database
            ' errors.
            Timer.Interval = 60000
        End If
        Timer.Enabled = True

    End Sub

    ''' <summary>
    ''' Handles at most one record per call. It returns True when the tick made progress or found
    ''' nothing new, and every exit passes through exitPoint, so only paths that set GoodToGo report
    ''' success.
    ''' </summary>
    Private Function ProcessNextRecord() As Boolean
        Dim GoodToGo As Boolean = False

        Dim errText As String = ""
        Dim rc As Integer
        Dim i As Integer
        Dim keys As String() = Nothing
        Dim values As String() = Nothing
        Dim objects As Object() = Nothing
        Dim o As Long
        Dim ImageData As Byte()

        Dim nextRec As Long = -1
        Dim O_ID As String = ""

        If Len(m_storedProc) = 0 Then
            WriteMessage("No StoredProcedure parameter defined in .INI file.")
            GoTo exitPoint
        End If

        If Len(m_D_ID) = 0 Then
            WriteMessage("No D_ID parameter defined in .INI file.")
            GoTo exitPoint
        End If

        rc = Me.RetrieveNextRecord(m_storedProc, m_currentRecord, m_D_ID, m_importProcessCount, m_modulus, nextRec, O_ID)

        If rc <> 0 Then
            GoTo exitPoint
        End If

        ' A next number not above the current one means no new record. This counts as success, so
        ' polling continues at the normal interval.
        If nextRec <= m_currentRecord Then
            GoodToGo = True
            GoTo exitPoint
        End If

        m_ObjectDB.DSN = m_DSN
        m_ObjectDB.DBUserName = m_DBUsername
        m_ObjectDB.DBPassword = m_DBPassword
        m_ObjectDB.Site = m_site
        m_ObjectDB.UserName = m_userName

        ' RetrieveS fills parallel arrays; o is the object count, and objects(0) is read as the
        ' image bytes.
        rc = m_ObjectDB.RetrieveS(O_ID, keys, values, objects, o)
        If rc <> 0 Then
            Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & " Error: " & m_ObjectDB.LastError)
            GoTo exitPoint

        End If

        ' With no image, the record is logged as an enrollment error and skipped by advancing the
        ' state, so it is not fetched again.
        If o < 1 Then
            Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & " No image found.")
            errText = ""
            For i = 0 To ERR_MSG_SIZE
                errText = errText & " "
            Next
            Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & errText)
            Call Me.LogEnrollmentError(m_D_ID, O_ID, errText)

            m_currentRecord = nextRec
            Me.SaveStateFile(m_currentRecord)
            GoodToGo = True
            GoTo exitPoint
        End If

        ImageData = CType(objects(0), Byte())

        ' UBound + 1 is the byte count; for example, a 0-based array with UBound 4999 holds 5000
        ' bytes. The image is displayed before the size check.
        Dim ImageLength As Long = UBound(ImageData) + 1
        DisplayImage(ImageData)

        ' A one-byte image is reported but the state is not advanced, so the same record is
        ' retried after the 60-second backoff.
        If ImageLength < 2 Then
            Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & " Invalid image size.")
            GoTo exitPoint
        End If

        ' VB array bounds are inclusive, so Template holds TemplateSize + 1 bytes; tmpltSize
        ' receives the length the extractor used.
        Dim Template(R1Functions.R1Function_TemplateSize) As Byte
        Dim tmpltSize As Integer

        rc = R1Functions.R1Function_Extract(ImageData, ImageLength, Template, tmpltSize)

        If rc <> 0 Then

            ' ErrMsg is filled with spaces first so the native call has room to write the message.
            Dim ErrMsg As String = ""
            For i = 0 To ERR_MSG_SIZE
                ErrMsg = ErrMsg + " "
            Next

            R1Functions.R1Function_GetLastError(ErrMsg, ERR_MSG_SIZE)
            ' Only these four message texts mark the image itself as unusable, and such records
            ' are logged and skipped. Any other extraction error leaves the state unchanged, so
            ' the record is retried.
            Dim isImageError = False
            If InStr(1, ErrMsg, "Error compressing image extraction") > 0 Then
                isImageError = True
            End If
            If InStr(1, ErrMsg, "Failed extracting template from image") > 0 Then
                isImageError = True
            End If
            If InStr(1, ErrMsg, "Error converting image") > 0 Then
                isImageError = True
            End If
            If InStr(1, ErrMsg, "Find Face Error: -10202") > 0 Then
                isImageError = True
            End If

            If isImageError Then
                Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & _
                                ErrMsg)
                Call Me.LogEnrollmentError(m_D_ID, O_ID, ErrMsg)

                ' so bad, do not keep trying
                m_currentRecord = nextRec
                Me.SaveStateFile(m_currentRecord)
                GoodToGo = True
            Else
                Me.WriteMessage("DID: " & m_D_ID & " State: " & nextRec & " OID: " & O_ID & _
                    ErrMsg)
            End If

            GoTo exitPoint
        End If

        ' A failed store leaves the state unchanged, so the record is tried again after the
        ' backoff.
        If StoreTemplateToDB(m_D_ID, O_ID, Template, tmpltSize) = False Then

            GoTo exitPoint
        End If

        Me.WriteMessage("DID:" & m_D_ID & ", OID:" & O_ID & vbCrLf & _
                        "  State: " & nextRec)

        ' The state advances only after the template is in the database. If SaveStateFile then
        ' fails, the in-memory number still moves on, but a restart would reread the older saved
        ' number.
        m_currentRecord = nextRec

        Me.SaveStateFile(m_currentRecord)

        GoodToGo = True

exitPoint:
        Return GoodToGo
    End Function

    Private Sub DisplayImage(ByRef img() As Byte)

        ' With ShowImage at 0, no decoding happens here. With it on, an image that
        ' Image.FromStream cannot read throws to Timer_Tick, which counts the tick as a failure.
        If m_showImage = 0 Then
            Exit Sub
        End If

        Dim photo As Image
        Dim imgHeight As Integer
        Dim imgWidth As Integer
        Dim scaleFactor As Double

        Dim mstream As New System.IO.MemoryStream(img)
        photo = Image.FromStream(mstream)

        imgHeight = photo.Height
        imgWidth = photo.Width

        ' Tall images are scaled to the picture box height, keeping the aspect ratio. For example,
        ' 640x480 in a 240-pixel-high box gives factor 0.5 and a 320x240 thumbnail; shorter images
        ' keep their size.
        If imgHeight > Me.PictureBox1.Height Then

            scaleFactor = Me.PictureBox1.Height / imgHeight

            imgHeight = Me.PictureBox1.Height
            imgWidth = imgWidth * scaleFactor
        End If
        ' The image may read from its stream until the thumbnail is made, so the stream, the image
        ' and the thumbnail shown before are released after it.
        Dim shownImage As Image = PictureBox1.Image
        PictureBox1.Image = photo.GetThumbnailImage(imgWidth, imgHeight, Nothing, IntPtr.Zero)
        If shownImage IsNot Nothing Then
            shownImage.Dispose()
        End If
        photo.Dispose()
        mstream.Close()
        mstream.Dispose()

    End Sub

    Private Function StoreTemplateToDB(ByVal D_ID As String, _
                                        ByVal O_ID As String, _
                                        ByVal tmplt() As Byte, _
                                        ByVal tmpltSize As Integer) _
                                      As Boolean
        Dim rc As Boolean = False
        Dim SQLConnectionstr As String
        Dim myCmd As SqlCommand
        Dim myConnection As SqlConnection = Nothing
        Dim p As SqlParameter
        Dim sql As String

        Try

            ' The template length goes into the SQL text, while the blob, O_ID and D_ID go as
            ' parameters. The whole Template array is passed as the blob.
            sql = "EXEC ROC_SMT_ImportTemplate_Upgrade @TemplateBlob, " + tmpltSize.ToString + ", @O_ID, @D_ID"
            ' Uses SQL Server login credentials for the MUGSHOT database on the configured server,
            ' while RetrieveNextRecord connects through the DB class by DSN.
            SQLConnectionstr = "Server=" + m_DBServer + ";database=MUGSHOT;UID=" + m_DBUsername + ";PWD=" + m_DBPassword

            myConnection = New SqlConnection(SQLConnectionstr)
            myCmd = New SqlCommand(sql, myConnection)

            p = New SqlParameter("@TemplateBlob", SqlDbType.VarBinary)
            p.Value = tmplt
            myCmd.Parameters.Add(p)
            myCmd.Parameters.AddWithValue("@O_ID", If(O_ID, ""))
            myCmd.Parameters.AddWithValue("@D_ID", If(D_ID, ""))
            myConnection.Open()
            myCmd.ExecuteNonQuery()
            myCmd = Nothing
            p = Nothing
            myConnection.Close()
            rc = True

        Catch ex As Exception
            rc = False
            WriteMessage(ex.Message)
            If myConnection IsNot Nothing Then
                myConnection.Close()
            End If
            GoTo exitPoint
        End Try

exitPoint:
        Return rc

    End Function

    ''' <summary>
    ''' Failures here return False without a message. The callers ignore the result, so a record is
    ''' still skipped even if its error was not logged.
    ''' </summary>
    Private Function LogEnrollmentError(ByVal D_ID As String, ByVal O_ID As String, ByVal errText As String) As Boolean
        Dim rc As Boolean = False
        Dim SQLConnectionstr As String
        Dim myCmd As SqlCommand
        Dim myConnection As SqlConnection = Nothing
        Dim sql As String

        Try

            SQLConnectionstr = "Server=" + m_DBServer + ";database=MUGSHOT;UID=" + m_DBUsername + ";PWD=" + m_DBPassword

            sql = "EXEC SmtEnrollLogError " & SMT_TYPE_R1.ToString & ",@D_ID,@O_ID,@ErrText"

            myConnection = New SqlConnection(SQLConnectionstr)
            myCmd = New SqlCommand(sql, myConnection)
            myCmd.Parameters.AddWithValue("@D_ID", If(D_ID, ""))
            myCmd.Parameters.AddWithValue("@O_ID", If(O_ID, ""))
            myCmd.Parameters.AddWithValue("@ErrText", If(errText, ""))

            myConnection.Open()
            myCmd.ExecuteNonQuery()
            myCmd = Nothing
            myConnection.Close()
            rc = True

        Catch ex As Exception
            rc = False
            If myConnection IsNot Nothing Then
                myConnection.Close()
            End If
            GoTo exitPoint
        End Try

exitPoint:
        Return rc

    End Function


    ' return 0 for no error
    Public Function RetrieveNextRecord(ByRef CustomStoredProcedure As String, ByVal CurrentRecord As Long, _
                     ByRef Top_D_ID As String, _
                     ByVal importProcessCount As Integer, _
                     ByVal modulus As Integer, _
                     ByRef NewRecord As Long, _
                     ByRef O_ID As String) As Integer
        Dim rc As Integer
        Dim objDB As New DB
        Dim sql As String
        Dim NextRecStr As String
        ' retVal starts at 1, so every early exit reports failure; each failure after a successful
        ' Connect disconnects first.
        Dim retVal As Integer = 1

        rc = objDB.Connect(m_DSN, m_DBUsername, m_DBPassword)
        If rc <> 0 Then
            WriteMessage(objDB.LastError)
            GoTo exitPoint
        End If

        ' ODBC call syntax with a return marker and six parameters: four inputs (current record,
        ' D_ID, process count, modulus) and two outputs (next record number, O_ID), each with a
        ' 2048-character buffer.
        sql = "{? = call " + CustomStoredProcedure + "(?, ?, ?, ?, ?, ?)}"

        rc = objDB.OpenQuery(sql)
        If rc <> 0 Then
            WriteMessage(objDB.LastError)
            objDB.Disconnect()
            GoTo exitPoint
        End If

        objDB.SetParameterByNumber(1, CStr(CurrentRecord), 128, "")
        objDB.SetParameterByNumber(2, Top_D_ID, 128, "")
        objDB.SetParameterByNumber(3, CStr(importProcessCount), 128, "")
        objDB.SetParameterByNumber(4, CStr(modulus), 128, "")

        objDB.SetParameterOutByNumber(5, 2048, "")
        objDB.SetParameterOutByNumber(6, 2048, "")

        rc = objDB.ExecuteQuery()
        If rc <> 0 Then
            WriteMessage(objDB.LastError)
            objDB.Disconnect()
            GoTo exitPoint
        End If

        ' Non-numeric or empty output becomes 0, which the caller treats as no new record whenever
        ' the current state is 0 or more.
        NextRecStr = objDB.GetParameterByNumber(5)
        If IsNumeric(NextRecStr) Then
            NewRecord = CLng(NextRecStr)
        Else

            NewRecord = 0
        End If

        O_ID = objDB.GetParameterByNumber(6)

        objDB.Disconnect()
        retVal = 0

exitPoint:
        Return (retVal)
    End Function


    ' return 0, if error
    Private Function SaveStateFile(ByVal StateNumber As Long) As Integer

        Dim statePath As String
        Dim backupPath As String
        Dim Success As Integer = 0
        Dim startupPath As String = System.IO.Directory.GetCurrentDirectory()
        startupPath = startupPath & "\"

        backupPath = startupPath + StateBackupFileName
        statePath = startupPath + StateFileName


        Try
            ' The previous state is copied to the .bak file before it is overwritten. If that copy
            ' fails, the new state is not written and 0 is returned without a message.
            If System.IO.File.Exists(statePath) = True Then
                FileCopy(statePath, backupPath)
            End If

        Catch ex As Exception
            Success = 0 ' bad!
            GoTo exitPoint
        End Try

        Try
            ' Writes a single line such as State=1234, using file number 1, which ReadStateFile
            ' also uses.
            FileOpen(1, statePath, OpenMode.Output)
            PrintLine(1, "State=" + StateNumber.ToString)
            FileClose(1)
            ' -1 is True in VB, which lets ReadStateFile test the result with Not.
            Success = -1 ' all OK
        Catch ex As Exception
            WriteMessage(ex.Message)
            Success = 0 ' bad!
            GoTo exitPoint
        End Try
exitPoint:
        Return Success
    End Function

    Private Sub ReadStateFile(ByRef StateNumber As Long)

  
        Dim textIn As String
        Dim keyValuePair() As String
        Dim stateText As String
        StateNumber = -1

        Dim startupPath As String = System.IO.Directory.GetCurrentDirectory()
        startupPath = startupPath & "\"

        Dim FileName As String = startupPath + StateFileName

        textIn = ""

        Try
            FileOpen(1, FileName, OpenMode.Input)
            Input(1, textIn)
            FileClose(1)
            ' Expects key=value; State=1234 splits into State and 1234, and Val converts the text.
            ' A line without "=" throws on keyValuePair(1), and a number beyond Integer range
            ' throws in CInt; both are handled like a missing file.
            keyValuePair = Split(textIn, "=")
            stateText = Trim(keyValuePair(1))

            StateNumber = CInt(Val(stateText))

        Catch ex As Exception
            ' A missing or unreadable state file restarts from 0 and writes a new one. If that
            ' write also fails, the state is -1. File 1 is closed first, in case the read failed.
            FileClose(1)
            StateNumber = 0
            If Not SaveStateFile(0) Then
                StateNumber = -1
            End If
        End Try
    End Sub

    Private Sub WriteMessage(ByVal strMsg As String)

        ' Shifts the five newest messages down one slot, dropping the oldest, then puts the new
        ' timestamped message on top.
        Me.m_statusMessage_6 = Me.m_statusMessage_5
        Me.m_statusMessage_5 = Me.m_statusMessage_4
        Me.m_statusMessage_4 = Me.m_statusMessage_3
        Me.m_statusMessage_3 = Me.m_statusMessage_2
        Me.m_statusMessage_2 = Me.m_statusMessage_1

        Me.m_statusMessage_1 = Date.Now.ToString() & " : " & strMsg
        Me.txtMessage.Text = Me.m_statusMessage_1 & vbCrLf & _
                                Me.m_statusMessage_2 & vbCrLf & _
                                Me.m_statusMessage_3 & vbCrLf & _
                                Me.m_statusMessage_4 & vbCrLf & _
                                Me.m_statusMessage_5 & vbCrLf & _
                                Me.m_statusMessage_6
    End Sub

End Class
