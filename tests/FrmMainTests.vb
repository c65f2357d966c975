Imports R1SmtUpgradeUtility

''' <summary>
''' R1SmtUpgradeUtility's jobs, through frmMain started in a working folder of the test's own.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temp folder for each test instance. It becomes the current directory, and the test
    ''' reads frmMain's .ini, .sta and .bak files from it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    ''' <summary>
    ''' Restored in Dispose before the folder is deleted.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' A unique D_ID keeps this test's rows apart from other tests' rows in the shared database.
    ''' </summary>
    Private ReadOnly d As String = Guid.NewGuid().ToString()
    Private ReadOnly objects As R1SmtUpgradeUtility.clsPMObjectDB = ObjectsOnMugshot()
    ''' <summary>
    ''' Every frmMain made by Start is kept here and disposed of in Dispose.
    ''' </summary>
    Private ReadOnly forms As New List(Of frmMain)

    Public Sub New()
        ' frmMain is created after this call, and the tests expect it to read and write its files
        ' in the current directory.
        Directory.SetCurrentDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The forms are disposed of before the directory is restored and the folder is deleted
        ' recursively.
        forms.ForEach(Sub(form) form.Dispose())
        Directory.SetCurrentDirectory(startFolder)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Writes the .ini, with an interval long enough that the timer never ticks in a test, the lines
    ''' given, then the database account.
    ''' </summary>
    Private Sub WriteIni(ByVal ParamArray lines() As String)
        ' The given lines come before the account lines.
        ' StartReadsTheIniAndShowsItsModulusInTheTitle expects a DBPassword passed here to take
        ' effect over the one written after it.
        File.WriteAllLines(Path.Combine(folder, "R1SmtUpgradeUtility.ini"), {"[Settings]", "Interval=600000"}.Concat(lines).Concat({"DBUser=PELLETO", "DBPassword=<password>"}))
    End Sub

    ''' <summary>
    ''' Starts frmMain on an .ini that names the upgrade procedure and this test's D_ID, and the lines given.
    ''' </summary>
    Private Function Start(ByVal ParamArray lines() As String) As frmMain
        WriteIni({"StoredProcedure=ObjectsRetrieveNextForUpgrade", "D_ID=" & d}.Concat(lines).ToArray())
        forms.Add(New frmMain())
        ' Show starts the form, which reads the .ini; the timer never fires because of the long
        ' interval.
        forms.Last().Show()
        Return forms.Last()
    End Function

    Private Function Tick(ByVal form As frmMain) As Boolean
        ' Runs one step of the processing directly. The tests expect True when a record was
        ' handled or skipped, and False when a login, the .ini or a store stopped it.
        Return CBool(CallPrivate(form, "ProcessNextRecord"))
    End Function

    ''' <summary>
    ''' Stores an object of this test's D_ID, with no bytes for Nothing; gives its state and O_ID.
    ''' </summary>
    Private Function Store(ByVal blob As Byte(), ByRef oid As String) As Integer
        Dim identifier As String = "", state As Integer
        If blob Is Nothing Then
            ' With no bytes, the object is stored by a blob id instead and flagged as JPG; with
            ' bytes it is stored as PNG.
            Assert.Equal(0, CInt(objects.InsertB_ID(d, "R1", "F1", "FI1", "B1", "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, identifier, "", "", 0, 0, "", "")))
        Else
            Assert.Equal(0, CInt(objects.Insert(d, "R1", "F1", "FI1", blob, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "PNG", 0, identifier, "", "", 0, 0, "", "")))
        End If
        ' Looks up the object after the state frmMain would start from, giving the state and O_ID
        ' that processing it should reach.
        Assert.Equal(0, objects.RetrieveByState(StoredState(), d, state, oid))
        Return state
    End Function

    Private Function StoredState() As Integer
        Dim stateFile As String = Path.Combine(folder, "R1SmtUpgradeUtility.sta")
        ' The .sta file holds "State=N": for "State=42", trimming and splitting on "=" give "42",
        ' which converts to 42. A missing file counts as 0.
        Return If(File.Exists(stateFile), CInt(File.ReadAllText(stateFile).Trim().Split("="c)(1)), 0)
    End Function

    Private Function Photo() As Byte()
        ' The local named file hides the File class, since VB names ignore case, so IO.File is
        ' written out.
        Dim file As String = MakePhoto(100, 120, 2)
        Photo = IO.File.ReadAllBytes(file)
        IO.File.Delete(file)
    End Function

    ''' <summary>
    ''' The first column of the first row that a query of one O_ID gives, or Nothing.
    ''' </summary>
    Private Function Scalar(ByVal sql As String, ByVal oid As String) As String
        Dim db As New DB()
        Assert.Equal(0, db.Connect("Mugshot", "PELLETO", "<password>"))
        db.OpenQuery(sql)
        ' Parameter 0 is the query's single "?".
        db.SetParameterByNumber(0, oid)
        Assert.Equal(0, db.RetrieveQuery())
        Dim eof As Boolean
        db.GetNext(eof)
        ' Nothing means no row. An empty string means a row whose column is empty.
        Scalar = If(eof, Nothing, db.GetColumnByNumber(0))
        db.Disconnect()
    End Function

    <Fact>
    Public Sub StartReadsTheIniAndShowsItsModulusInTheTitle()
        WriteIni("Modulus=3", "D_ID=7")
        Using form As New R1SmtUpgradeUtility.frmMain()
            form.Show()
            Assert.EndsWith(" Mod:3", form.Text)
            Assert.Contains("Initialization complete.", form.txtMessage.Text)
            Assert.Equal("7", GetField(form, "m_D_ID"))
        End Using
        ' Closing the form writes State=0 when no state file existed.
        Assert.Equal("State=0", File.ReadAllText(Path.Combine(folder, "R1SmtUpgradeUtility.sta")).Trim())

        ' An empty state file starts from 0 too.
        File.WriteAllText(Path.Combine(folder, "R1SmtUpgradeUtility.sta"), "")
        Using form As New R1SmtUpgradeUtility.frmMain()
            form.Show()
            Assert.Equal(0L, GetField(form, "m_currentRecord"))
        End Using
        Assert.Equal("State=0", File.ReadAllText(Path.Combine(folder, "R1SmtUpgradeUtility.sta")).Trim())

        ' The database account is the .ini's.
        Dim wrongAccount As frmMain = Start("DBPassword=not the password")
        ' The form still starts, but the first step fails to log in and returns False.
        Assert.False(Tick(wrongAccount))
        Assert.Contains("Login failed", wrongAccount.txtMessage.Text)
    End Sub

    <Fact>
    Public Sub ANewRecordIsUpgradedShownAndItsStateSavedWithTheOldOneKept()
        Dim oid As String = ""
        Dim state As Integer = Store(Photo(), oid)
        Dim form As frmMain = Start("ShowImage=1")

        Assert.True(Tick(form))
        Assert.Contains("DID:" & d & ", OID:" & oid, form.txtMessage.Text)
        Assert.NotNull(form.PictureBox1.Image)
        ' The stored template's size matches the engine's template size, compared as text.
        Assert.Equal(CStr(R1UpgradeUtility.R1Functions.R1Function_TemplateSize()), Scalar("SELECT ""TemplateSize"" FROM smt_templates WHERE ""O_ID"" = ?", oid))
        Assert.Equal(state, StoredState())
        ' The .bak keeps the state file's previous content.
        Assert.Equal("State=0", File.ReadAllText(Path.Combine(folder, "R1SmtUpgradeUtility.bak")).Trim())
    End Sub

    <Fact>
    Public Sub ARecordWithNoImageIsLoggedAndSkipped()
        Dim oid As String = ""
        Dim state As Integer = Store(Nothing, oid)
        Dim form As frmMain = Start()

        Assert.True(Tick(form))
        Assert.Contains("No image found.", form.txtMessage.Text)
        ' An error row exists for the object, with empty ErrText.
        Assert.Equal("", Scalar("SELECT ""ErrText"" FROM smt_enroll_errors WHERE ""O_ID"" = ?", oid))
        Assert.Equal(state, StoredState())
    End Sub

    <Fact>
    Public Sub AnImageTheEngineRefusesIsLoggedAndSkippedWhileAFailedStoreIsLeftForARetry()
        Dim refused As String = ""
        Dim state As Integer = Store(Encoding.ASCII.GetBytes("not a photo"), refused)
        ' Shown, these bytes fail to load as an image: the timer goes on, to try the record again.
        Dim shown As frmMain = Start("ShowImage=1")
        ' Timer_Tick is called with the form as sender, as the timer would call it.
        CallPrivate(shown, "Timer_Tick", shown, EventArgs.Empty)
        Assert.True(shown.Timer.Enabled)
        ' The interval changes from the .ini's 600000 to 60000 for the retry.
        Assert.Equal(60000, shown.Timer.Interval)
        ' The state is not advanced, so the same record comes up again.
        Assert.Equal(0, StoredState())
        ' A fresh form without ShowImage hands the bytes to the engine, which refuses them; the
        ' error is logged and the state moves past the record.
        Assert.True(Tick(Start()))
        Assert.Contains("Error converting image", Scalar("SELECT ""ErrText"" FROM smt_enroll_errors WHERE ""O_ID"" = ?", refused))
        Assert.Equal(state, StoredState())

        Dim good As String = ""
        Store(Photo(), good)
        ' With this DBServer the store fails: no template row is written and the state stays at
        ' the refused record.
        Assert.False(Tick(Start("DBServer=localhost,1434")))
        Assert.Null(Scalar("SELECT ""O_ID"" FROM smt_templates WHERE ""O_ID"" = ?", good))
        Assert.Equal(state, StoredState())
    End Sub

    <Fact>
    Public Sub ANextRecordNotAboveTheStateChangesNothing()
        Dim oid As String = ""
        Dim state As Integer = Store(Photo(), oid)
        ' Setting the state to the record's own state leaves no record of this D_ID above it.
        File.WriteAllText(Path.Combine(folder, "R1SmtUpgradeUtility.sta"), "State=" & state)

        Assert.True(Tick(Start()))
        Assert.Null(Scalar("SELECT ""O_ID"" FROM smt_templates WHERE ""O_ID"" = ?", oid))
        Assert.Equal(state, StoredState())
        ' When nothing is processed, no .bak is written.
        Assert.False(File.Exists(Path.Combine(folder, "R1SmtUpgradeUtility.bak")))
    End Sub

    <Fact>
    Public Sub AMissingIniStoredProcedureOrDIDWritesItsMessage()
        Using form As New frmMain()
            form.Show()
            ' Without an .ini the modulus is 0.
            Assert.EndsWith(" Mod:0", form.Text)
            Assert.False(Tick(form))
            Assert.Contains("No StoredProcedure parameter defined in .INI file.", form.txtMessage.Text)
        End Using
        WriteIni("StoredProcedure=ObjectsRetrieveNextForUpgrade")
        Using form As New frmMain()
            form.Show()
            Assert.False(Tick(form))
            Assert.Contains("No D_ID parameter defined in .INI file.", form.txtMessage.Text)
        End Using
    End Sub

End Class
