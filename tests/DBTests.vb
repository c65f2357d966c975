Imports R1SmtUpgradeUtility

''' <summary>
''' The rules of DB that clsPMObjectDB's jobs rest on, against the PostgreSQL replacement.
''' </summary>
Public Class DBTests
    Implements IDisposable

    Private ReadOnly db As New DB()
    Private ReadOnly objects As R1SmtUpgradeUtility.clsPMObjectDB = ObjectsOnMugshot()
    ''' <summary>
    ''' Each test instance gets a new GUID string here, so the row its constructor inserts can be
    ''' found again by it, as the SELECT on D_ID in the last test does.
    ''' </summary>
    Private ReadOnly d As String = Guid.NewGuid().ToString()
    Private ReadOnly photo As Byte() = {&HFF, &HD8, &HFF, 7, 8, 9}
    ''' <summary>
    ''' This is empty at declaration and passed ByRef to Insert in the constructor, where a ReadOnly
    ''' field may still be written, so it holds whatever Insert returned there.
    ''' </summary>
    Private ReadOnly oid As String = ""

    Public Sub New()
        Dim identifier As String = ""
        ' xUnit builds a new instance for every test, so each test starts after inserting its own
        ' row under its own d.
        Assert.Equal(0, CInt(objects.Insert(d, "R9", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, identifier, "", "", 0, 0, "", oid)))
        Assert.Equal(0, db.Connect("Mugshot", "PELLETO", "<password>"))
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, so each connection lasts one test only.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        db.Disconnect()
    End Sub

    Private Function Rows(ByVal id As String) As Integer
        Dim columns As String() = Nothing, data As String() = Nothing, images As Object() = Nothing, n As Integer
        ' The Retrieve call itself must succeed; the count it reports through n is what callers
        ' compare.
        Assert.Equal(0, objects.Retrieve(id, columns, data, images, n))
        Return n
    End Function

    <Fact>
    Public Sub SlotsBindByPositionTheReturnSlotIsFilledInAndOutputsComeBack()
        Assert.Equal(0, db.OpenQuery("{? = call ObjectsRetrieveR_ID_D_ID(?, ?, ?)}"))
        ' A second OpenQuery while the first is still open is expected to give 1, so the slots set
        ' next belong to the first call, whose slot 0 is the return value.
        Assert.Equal(1, db.OpenQuery("{? = call ObjectsRetrieveR_ID(?, ?)}"))
        db.SetParameterByNumber(1, oid)
        ' Slot 3 is marked output before slot 2, yet the values read back match by position: slot
        ' 0 as "0", slot 2 as "R9" and slot 3 as d.
        db.SetParameterOutByNumber(3)
        db.SetParameterOutByNumber(2)
        Assert.Equal(0, db.ExecuteQuery())
        Assert.Equal({"0", "R9", d}, {db.GetParameterByNumber(0), db.GetParameterByNumber(2), db.GetParameterByNumber(3)})
        ' The same query runs again with its slots.
        Assert.Equal(0, db.ExecuteQuery())
        Assert.Equal("R9", db.GetParameterByNumber(2))
        db.CloseQuery()

        ' A slot set as output and then given a value keeps its output size both ways.
        Dim longIdentifier As New String("x"c, 200)
        ' There are twenty-one argument slots after the return slot 0, and slot 15 is marked
        ' output with size 2048 before it is given a 200-character value.
        Assert.Equal(0, db.OpenQuery("{? = call ObjectsInsertB_ID(" & String.Join(", ", Enumerable.Repeat("?", 21)) & ")}"))
        db.SetParameterOutByNumber(15, 2048)
        For slot As Integer = 1 To 21
            db.SetParameterByNumber(slot, If(slot = 15, longIdentifier, ""))
        Next
        Assert.Equal(0, db.ExecuteQuery())
        Assert.Equal(longIdentifier, db.GetParameterByNumber(15))
        db.CloseQuery()

        ' A slot set as output and then given a value is sent both ways.
        Dim identifier As String = "ID-" & d, newOid As String = ""
        Assert.Equal(0, CInt(objects.Insert(d, "R9", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, identifier, "", "", 0, 0, "", newOid)))
        Assert.Equal("ID-" & d, identifier)
    End Sub

    <Fact>
    Public Sub RowsComeBackColumnByColumnAndBytesWhole()
        Assert.Equal(0, db.OpenQuery("{call ObjectsRetrieve(?, ?, ?)}"))
        db.SetParameterByNumber(0, "S1")
        db.SetParameterByNumber(1, "tester")
        db.SetParameterByNumber(2, oid)
        Assert.Equal(0, db.RetrieveQuery())
        Dim eof As Boolean, image As Byte() = Nothing
        Assert.Equal(0, db.GetNext(eof))
        Assert.False(eof)
        Assert.Equal("R9", db.GetColumn("R_ID"))
        Assert.Equal("O_ID", db.GetColumnName(1))
        Assert.Equal(oid, db.GetColumnByNumber(1))
        Assert.Equal(0, db.GetImage("Blob", image))
        Assert.Equal(photo, image)
        Assert.Equal(0, db.GetNext(eof))
        Assert.True(eof)
        ' A second OpenQuery while the retrieve is still open is expected to fail with 1.
        Assert.Equal(1, db.OpenQuery("{call ObjectsRetrieve(?, ?, ?)}"))

        ' Once the query is closed, the next one runs on the same connection.
        db.CloseQuery()
        Assert.Equal(0, db.OpenQuery("{call ObjectsRetrieve(?, ?, ?)}"))
        db.SetParameterByNumber(0, "S1")
        db.SetParameterByNumber(1, "tester")
        db.SetParameterByNumber(2, oid)
        Assert.Equal(0, db.RetrieveQuery())
        eof = False
        Assert.Equal(0, db.GetNext(eof))
        Assert.Equal(oid, db.GetColumn("O_ID"))
    End Sub

    <Fact>
    Public Sub ARolledBackTransactionLeavesNoChangeAndACommittedOneKeepsIt()
        ' Rollback runs first, so the deleted row must still count 1 and the commit pass then has
        ' a row to delete, leaving 0.
        For Each commit As Boolean In {False, True}
            Assert.Equal(0, db.BeginTransAction())
            ' A nested begin is expected to give 1 instead of starting a second transaction.
            Assert.Equal(1, db.BeginTransAction())
            Assert.Equal(0, db.OpenQuery("{? = call ObjectsDelete(?, ?, ?)}"))
            db.SetParameterByNumber(1, "S1")
            db.SetParameterByNumber(2, "tester")
            db.SetParameterByNumber(3, oid)
            Assert.Equal(0, db.ExecuteQuery())
            db.CloseQuery()
            Assert.Equal(0, If(commit, db.CommitTransAction(), db.RollBackTransaction()))
            Assert.Equal(If(commit, 0, 1), Rows(oid))
        Next
        ' After the final commit no transaction is open, so one more commit is expected to give 1.
        Assert.Equal(1, db.CommitTransAction())
    End Sub

    <Fact>
    Public Sub AFailureReturnsOneAndItsMessageStaysInLastErrorAfterASuccess()
        Assert.Equal(0, db.OpenQuery("{? = call NoSuchProcedure(?)}"))
        db.SetParameterByNumber(1, oid)
        Assert.Equal(1, db.ExecuteQuery())
        Dim message As String = db.LastError
        ' The test expects the failing name in lower case, as the database behind the connection
        ' reports it.
        Assert.Contains("nosuchprocedure", message)
        db.CloseQuery()

        Assert.Equal(0, db.OpenQuery("{? = call ObjectsRetrieveR_ID(?, ?)}"))
        db.SetParameterByNumber(1, oid)
        db.SetParameterOutByNumber(2)
        Assert.Equal(0, db.ExecuteQuery())
        ' The successful call is expected to leave LastError exactly as the failure set it, not
        ' cleared.
        Assert.Equal(message, db.LastError)
    End Sub

    <Fact>
    Public Sub AQueryAfterAProcedureCallOnTheSameConnectionGivesItsColumnsAndRow()
        ' Deleting an object that does not exist is expected to succeed, which leaves a plain
        ' parameterised SELECT to run next on the same connection.
        Assert.Equal(0, db.OpenQuery("{call ObjectsPhysicalDelete(?)}"))
        db.SetParameterByNumber(0, "no-such-object")
        Assert.Equal(0, db.ExecuteQuery())
        db.CloseQuery()
        Assert.Equal(0, db.OpenQuery("SELECT ""O_ID"", ""Blob"", ""DisplayRotation"" FROM objects WHERE ""D_ID"" = ?"))
        db.SetParameterByNumber(0, d)
        Assert.Equal(0, db.RetrieveQuery())
        ' The count must match the three columns the SELECT names.
        Assert.Equal(3, db.ColumnCount())
        Dim eof As Boolean
        Assert.Equal(0, db.GetNext(eof))
        Assert.False(eof)
        Assert.Equal(oid, db.GetColumn("O_ID"))
    End Sub

End Class
