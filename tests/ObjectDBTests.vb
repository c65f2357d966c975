Imports R1SmtUpgradeUtility

''' <summary>
''' clsPMObjectDB's jobs against the PostgreSQL replacement, each test under a D_ID of its own.
''' </summary>
Public Class ObjectDBTests

    ''' <summary>
    ''' Each test gets its own instance, so changing DSN in AMissingDsnReturnsOneWithLastError
    ''' touches no other test.
    ''' </summary>
    Private ReadOnly objects As R1SmtUpgradeUtility.clsPMObjectDB = ObjectsOnMugshot()
    Private ReadOnly d As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Eight bytes that tests compare back byte for byte; their length is checked against
    ''' RetrieveBlobSize.
    ''' </summary>
    Private ReadOnly photo As Byte() = {&HFF, &HD8, &HFF, 1, 2, 3, 4, 5}

    ''' <summary>
    ''' Stores a full object with fixed values: rotation 90, "desc", "narr", 51.5 and -0.25. The
    ''' file identifier "FI-" &amp; d lets RetrieveViewsSR find this test's objects. An empty parent
    ''' means no parent, and the new O_ID is returned.
    ''' </summary>
    Private Function Store(ByVal r As String, ByVal type As String, Optional ByVal format As String = "JPG", Optional ByVal parent As String = "") As String
        Dim oid As String = "", identifier As String = ""
        Ok(objects.Insert(d, r, "F1", "FI-" & d, photo, type, "A", "CAPTURE", "M", "NONE", format, 90, identifier, "desc", "narr", 51.5D, -0.25D, parent, oid))
        Return oid
    End Function

    ''' <summary>
    ''' A call that succeeded; otherwise the failure shows the database's message.
    ''' </summary>
    Private Sub Ok(ByVal result As Object)
        ' On failure, the database's LastError becomes the assertion message.
        Assert.True(CInt(result) = 0, objects.LastError)
    End Sub

    ''' <summary>
    ''' The rows that a Retrieve* method handed back, each as column name to text.
    ''' </summary>
    Friend Shared Function Table(ByVal columns As String(), ByVal data As String(), ByVal numRows As Integer) As List(Of Dictionary(Of String, String))
        ' Each row in data takes columns.Length - 1 values, so the last column name gets no value.
        ' For example, with three names the width is 2, and row 1 is data(2) and data(3).
        Dim width As Integer = columns.Length - 1
        ' ToDictionary throws if two column names repeat.
        Return Enumerable.Range(0, numRows).Select(Function(r) Enumerable.Range(0, width).ToDictionary(Function(c) columns(c), Function(c) data(r * width + c))).ToList()
    End Function

    Private Function Fields(ByVal oid As String) As Dictionary(Of String, String)
        Dim columns As String() = Nothing, data As String() = Nothing, images As Object() = Nothing, n As Integer
        Ok(objects.RetrieveD(oid, columns, data, images, n))
        ' Single throws unless RetrieveD gave exactly one row.
        Return Table(columns, data, n).Single()
    End Function

    <Fact>
    Public Sub StoreHandsBackTheNewObjectsIdsAndKeepsWhatWasSent()
        Dim oid As String = "", identifier As String = ""
        ' An empty oid and identifier are filled in through ByRef.
        Ok(objects.Insert(d, "R1", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 90, identifier, "desc", "narr", 51.5D, -0.25D, "", oid))
        Assert.NotEmpty(oid)
        Assert.NotEmpty(identifier)
        ' UserName comes from the objects' UserName property ("tester"), not from an argument.
        Assert.Equal({d, "90", "desc", "tester"}, {Fields(oid)("D_ID"), Fields(oid)("DisplayRotation"), Fields(oid)("Description"), Fields(oid)("UserName")})
        Dim callersOid As String = "MY-" & d
        ' A non-empty oid passed in is kept as the new object's O_ID.
        Ok(objects.Insert(d, "R1", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, "", "", "", 0, 0, "", callersOid))
        Assert.Equal("MY-" & d, callersOid)
        Assert.Equal(d, Fields(callersOid)("D_ID"))

        Dim mine As String = "MINE-" & d
        Dim given As String = ""
        ' InsertEx stores the four numbers 11 to 14 as a face position and keeps the given
        ' identifier.
        Ok(objects.InsertEx(d, "R1", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, mine, "", "", 0, 0, "", 11, 12, 13, 14, given))
        Dim columns As String() = Nothing, data As String() = Nothing, n As Integer
        Ok(objects.FacePositionRetrieveBy_O_ID(given, columns, data, n))
        Assert.Equal({"11", "12", "13", "14"}, data.Take(4))
        Assert.Equal(mine, Fields(given)("Identifier"))

        Dim byBlobId As String = ""
        Ok(objects.InsertB_ID(d, "R1", "F1", "FI1", "B-7", "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, "", "", "", 0, 0, "", byBlobId))
        Assert.Equal("B-7", Fields(byBlobId)("B_ID"))

        Dim thumb As String = "", thumbByBlobId As String = "", thumbIdentifier As String = ""
        ' A thumbnail is linked to its full object through Full_O_ID and carries the thumbnail
        ' type passed.
        Ok(objects.ThumbnailInsert(d, "R1", "F1", "FI1", photo, "FACEFRONT", "CAPTURE", "M", "NONE", "JPG", 0, thumbIdentifier, oid, "T1", thumb))
        Ok(objects.ThumbnailInsertB_ID(d, "R1", "F1", "FI1", "B-8", "FACEFRONT", "CAPTURE", "M", "NONE", "JPG", 0, "", oid, "T2", thumbByBlobId))
        Assert.Equal({oid, "T2", "B-8"}, {Fields(thumbByBlobId)("Full_O_ID"), Fields(thumbByBlobId)("ThumbnailType_ID"), Fields(thumbByBlobId)("B_ID")})
        Assert.Equal(oid, Fields(thumb)("Full_O_ID"))

        Dim loose As String = "", looseNoSecurity As String = ""
        Ok(objects.InsertLl(photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, "", "", "", 1.5D, 2.5D, "", loose))
        Ok(objects.InsertLlNoSecurity(photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, "", "", "", 1.5D, 2.5D, "", looseNoSecurity))
        Assert.Equal("JPG", Fields(loose)("ObjectFormatCode"))
        Assert.Equal("", Fields(looseNoSecurity)("D_ID"))
    End Sub

    <Fact>
    Public Sub ChangeReplacesTheBytesAndUpdatesTheFields()
        Dim oid As String = Store("R1", "FACEFRONT")
        Dim size As String = ""
        ' New Byte(99) has upper bound 99, so it holds 100 bytes, which matches the size read
        ' back.
        Ok(objects.Replace(New Byte(99) {}, oid))
        Ok(objects.RetrieveBlobSize(oid, size))
        Assert.Equal("100", size)

        ' Empty strings leave fields unchanged: Narrative stays "narr" while R_ID, rotation and
        ' description change.
        Ok(objects.Update(oid, "", "R2", "", "", "", "", "", "", "", "", 180, "", "new desc", "", 0, 0, ""))
        Assert.Equal({"R2", "180", "new desc", "narr"}, {Fields(oid)("R_ID"), Fields(oid)("DisplayRotation"), Fields(oid)("Description"), Fields(oid)("Narrative")})

        ' UpdateAll writes every field, so an empty Description overwrites "desc".
        Ok(objects.UpdateAll(oid, d, "R3", "F3", "FI3", "FACEFRONT", "B", "SCAN", "M", "NONE", "PNG", 0, "ID3", "", "", 0, 0, ""))
        Assert.Equal({"R3", "PNG", "ID3", ""}, {Fields(oid)("R_ID"), Fields(oid)("ObjectFormatCode"), Fields(oid)("Identifier"), Fields(oid)("Description")})

        Ok(objects.UpdateBID(oid, "B-9"))
        Assert.Equal("B-9", Fields(oid)("B_ID"))
    End Sub

    <Fact>
    Public Sub DeleteHidesTheObjectDeleteExUndoesItAndPhysicalDeleteRemovesIt()
        Dim oid As String = Store("R1", "FACEFRONT")
        Dim columns As String() = Nothing, data As String() = Nothing, images As Object() = Nothing, n As Integer

        ' Delete hides the object from Retrieve, while RetrieveD still shows it with Deleted =
        ' "1".
        Ok(objects.Delete(oid))
        Ok(objects.Retrieve(oid, columns, data, images, n))
        Assert.Equal(0, n)
        Ok(objects.RetrieveD(oid, columns, data, images, n))
        Assert.Equal("1", Table(columns, data, n).Single()("Deleted"))

        ' DeleteEx with 0 makes the object visible to Retrieve again.
        Ok(objects.DeleteEx(oid, 0))
        Ok(objects.Retrieve(oid, columns, data, images, n))
        Assert.Equal(1, n)

        ' PhysicalDelete removes the row, so RetrieveD finds nothing either.
        Ok(objects.PhysicalDelete(oid))
        Ok(objects.RetrieveD(oid, columns, data, images, n))
        Assert.Equal(0, n)
    End Sub

    <Fact>
    Public Sub ReadObjectsGivesTheirRowsAndBytes()
        Dim oid As String = Store("R1", "FACEFRONT")
        Dim columns As String() = Nothing, data As String() = Nothing, images As Object() = Nothing, n As Integer

        Ok(objects.Retrieve(oid, columns, data, images, n))
        ' The Blob column holds the text "BLOB"; the bytes are in images(0).
        Assert.Equal("BLOB", Table(columns, data, n).Single()("Blob"))
        Assert.Equal(photo, images(0))
        Ok(objects.RetrieveS(oid, columns, data, images, n))
        Assert.Equal(photo, images(0))
        Ok(objects.RetrieveSF("R1", oid, columns, data, images, n))
        Assert.Equal(1, n)
        ' RetrieveSF also matches on R_ID, so another record gives no rows.
        Ok(objects.RetrieveSF("other record", oid, columns, data, images, n))
        Assert.Equal(0, n)

        Dim thumb As String = "", identifier As String = ""
        Ok(objects.ThumbnailInsert(d, "R1", "F1", "FI1", New Byte() {9, 9}, "FACEFRONT", "CAPTURE", "M", "NONE", "JPG", 0, identifier, oid, "T1", thumb))
        Ok(objects.ThumbnailRetrieveFullOID(oid, columns, data, images, n))
        Assert.Equal(New Byte() {9, 9}, images(0))
        Ok(objects.ThumbnailRetrieveAll(oid, columns, data, images, n))
        ' The full object comes first, then its thumbnail.
        Assert.Equal({oid, thumb}, Table(columns, data, n).Select(Function(row) row("O_ID")))

        Dim r As String = "", dd As String = "", size As String = ""
        Ok(objects.RetrieveR_ID(oid, r))
        Assert.Equal("R1", r)
        r = ""
        Ok(objects.RetrieveR_ID_D_ID(oid, r, dd))
        Assert.Equal({"R1", d}, {r, dd})
        Ok(objects.RetrieveBlobSize(oid, size))
        Assert.Equal(CStr(photo.Length), size)
        ' Runs the named procedure for the O_ID; its D_ID column is named "d".
        Ok(objects.RetrieveDataByO_ID("ObjectsRetrieveR_ID_D_ID", oid, columns, data, n))
        Assert.Equal(d, Table(columns, data, n).Single()("d"))
        ' A name containing ";" is refused with 1.
        Assert.Equal(1, objects.RetrieveDataByO_ID("ObjectsRetrieve;x", oid, columns, data, n))
        Ok(objects.RetrieveFieldInfo(oid, columns, data, n))
        ' RetrieveFieldInfo gives one Field/Value row per field, turned here into a map.
        Dim info As Dictionary(Of String, String) = Table(columns, data, n).ToDictionary(Function(row) row("Field"), Function(row) row("Value"))
        Assert.Equal({d, "desc"}, {info("D_ID"), info("Description")})
    End Sub

    <Fact>
    Public Sub ReadViewsListTheRecordsObjectsByKind()
        Dim face As String = Store("R1", "FACEFRONT")
        Dim thumb As String = "", identifier As String = ""
        Ok(objects.ThumbnailInsert(d, "R1", "F1", "FI-" & d, photo, "FACEFRONT", "SCAN", "M", "NONE", "JPG", 0, identifier, face, "T1", thumb))
        Dim gone As String = Store("R1", "FACEFRONT")
        Ok(objects.Delete(gone))
        Dim columns As String() = Nothing, data As String() = Nothing, n As Integer
        ' The lambda reads columns, data and n each time it runs, so every call reflects the
        ' latest Retrieve.
        Dim ids = Function() Table(columns, data, n).Select(Function(row) row("O_ID")).ToArray()

        ' The deleted object is left out; the face and its thumbnail remain.
        Ok(objects.RetrieveViewsSR("FI-" & d, columns, data, n))
        Assert.Equal({face, thumb}, ids())
        Ok(objects.RetrieveRecordViewsSR(d, "R1", columns, data, n))
        Assert.Equal({face, thumb}, ids())
        Ok(objects.RetrieveRecordViewsSRF(d, "R1", columns, data, n))
        ' The SRF lookup gives only the full object, without its thumbnail.
        Assert.Equal({face}, ids())
        Ok(objects.RetrieveRecordViewsV(d, "R1", columns, data, n))
        ' The V lookup includes the deleted object as well.
        Assert.Equal({face, thumb, gone}, ids())
        Ok(objects.RetrieveCaptureViewsSR(d, "R1", columns, data, n))
        ' The thumbnail was stored as SCAN, not CAPTURE, so only the face is listed.
        Assert.Equal({face}, ids())
    End Sub

    <Fact>
    Public Sub StateLookupsGiveTheNextObjectOfTheirKindAfterTheCurrentState()
        Dim largest As String = ""
        ' Taken before storing, so every object this test stores gets a state above it; tests do
        ' not run in parallel.
        Ok(objects.RetrieveLargestState(largest))
        Dim face As String = Store("R1", "FACEFRONT")
        Dim thumb As String = "", identifier As String = ""
        Ok(objects.ThumbnailInsert(d, "R1", "F1", "FI1", photo, "FACEFRONT", "CAPTURE", "M", "NONE", "JPG", 0, identifier, face, "T1", thumb))
        Dim rightIndex As String = Store("R2", "RI")
        Dim rightIndexWsq As String = Store("R2", "RI", "WSQ", rightIndex)
        Dim leftLittle As String = Store("R2", "LL")

        Dim newState As Integer, oid As String = "", topD As String = "", wsq As String = ""
        ' From state 0 within this D_ID, the face comes first.
        Ok(objects.RetrieveByState(0, d, newState, oid))
        Assert.Equal(face, oid)
        Dim faceState As Integer = newState
        Assert.True(faceState > CInt(largest))
        ' After the face's state, the thumbnail comes next.
        Ok(objects.RetrieveByState(faceState, d, newState, oid))
        Assert.Equal(thumb, oid)
        Ok(objects.RetrieveByStateCustom("ObjectsRetrieveByState", faceState, d, newState, oid))
        Assert.Equal(thumb, oid)
        ' No face comes after the face's state, so the O_ID is "" and the state 0.
        Ok(objects.RetrieveByFaceState(faceState, d, newState, oid))
        Assert.Equal("", oid)
        Assert.Equal(0, newState)
        ' The Multi lookup spans all D_IDs from the earlier largest state and also reports the
        ' D_ID it found.
        Ok(objects.RetrieveByFaceStateMulti(CInt(largest), newState, oid, topD))
        Assert.Equal({face, d}, {oid, topD})
        ' After the face's state, the full-object lookup skips the thumbnail and gives the right
        ' index object.
        Ok(objects.RetrieveByFullState(faceState, d, newState, oid))
        Assert.Equal(rightIndex, oid)
        ' The Ex lookup gives the right index object together with its WSQ child, stored with
        ' rightIndex as parent.
        Ok(objects.RetrieveByFPStateEx(0, d, newState, oid, wsq))
        Assert.Equal({rightIndex, rightIndexWsq}, {oid, wsq})
        Ok(objects.RetrieveByFPState(0, d, newState, oid))
        Assert.Equal("", oid)

        Dim o(19) As String
        ' Twenty ByRef slots. The test expects the right index object and its WSQ in slots 2 and
        ' 3, the LL object in slot 18, and slot 0 empty.
        Ok(objects.RetrieveAllByFPStateEx(0, d, newState, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7), o(8), o(9), o(10), o(11), o(12), o(13), o(14), o(15), o(16), o(17), o(18), o(19)))
        Assert.Equal({rightIndex, rightIndexWsq}, {o(2), o(3)})
        Assert.Equal(leftLittle, o(18))
        Assert.Equal("", o(0))
        Ok(objects.RetrieveLargestState(largest))
        ' The last state reached equals the largest state now stored.
        Assert.Equal(CInt(largest), newState)
    End Sub

    <Fact>
    Public Sub ReviewMovesAnObjectBetweenTheReviewLookups()
        Dim oid As String = Store("R1", "FACEFRONT")
        Dim verified As Integer, newState As Integer, found As String = ""
        Dim columns As String() = Nothing, data As String() = Nothing, n As Integer

        ' A newly stored object counts as unverified.
        Ok(objects.RetrieveByFullUnVerifyByState(0, d, newState, found))
        Assert.Equal(oid, found)
        Ok(objects.Verify(oid))
        Ok(objects.RetrieveVerified(oid, verified))
        Assert.Equal(1, verified)
        Ok(objects.RetrieveByFullUnVerifyByState(0, d, newState, found))
        Assert.Equal("", found)
        Ok(objects.UnVerify(oid))
        Ok(objects.RetrieveVerified(oid, verified))
        Assert.Equal(0, verified)

        Ok(objects.Reject(oid))
        ' The reason given to RejectEx shows in the record's retakes.
        Ok(objects.RejectEx(oid, "blurred"))
        Ok(objects.RetrieveRetakes(d, columns, data, n))
        Assert.Equal("blurred", Table(columns, data, n).Single()("RejectReason"))
        Ok(objects.RejectFinal(oid))
        Ok(objects.RetrieveFullRejectFinalByState(0, d, newState, found))
        Assert.Equal(oid, found)
        ' After RecheckFinal, the Ex lookup finds the object but the plain unverified lookup does
        ' not.
        Ok(objects.RecheckFinal(oid))
        Ok(objects.RetrieveByFullUnVerifyByStateEx(0, d, newState, found))
        Assert.Equal(oid, found)
        Ok(objects.RetrieveByFullUnVerifyByState(0, d, newState, found))
        Assert.Equal("", found)
        Ok(objects.RejectFinal(oid))
        ' RemoveFinal takes the object out of the reject-final lookup.
        Ok(objects.RemoveFinal(oid))
        Ok(objects.RetrieveFullRejectFinalByState(0, d, newState, found))
        Assert.Equal("", found)
    End Sub

    <Fact>
    Public Sub AMissingDsnReturnsOneWithLastError()
        objects.DSN = "NoSuchDsn"
        Dim oid As String = "", identifier As String = ""
        ' With an unknown DSN the call returns 1, sets LastError and leaves oid empty.
        Assert.Equal(1, objects.Insert(d, "R1", "F1", "FI1", photo, "FACEFRONT", "A", "CAPTURE", "M", "NONE", "JPG", 0, identifier, "", "", 0, 0, "", oid))
        Assert.NotEmpty(objects.LastError)
        Assert.Equal("", oid)
    End Sub

End Class
