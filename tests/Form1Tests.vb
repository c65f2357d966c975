''' <summary>
''' R1FunctionsTest's jobs, through its own form and the face-engine stand-in.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets a fresh form,
    ''' and Dispose closes it afterwards.
    ''' </summary>
    Private ReadOnly form As New R1FunctionsTest.Form1()
    ''' <summary>
    ''' Every file a test creates is recorded here so that Dispose can delete it, including the
    ''' empty temp file used as a non-photo.
    ''' </summary>
    Private ReadOnly photos As New List(Of String)

    Public Sub New()
        form.Show()
        ' DoEvents pumps the messages queued by Show, so the form is fully shown before a test
        ' clicks its controls.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        form.Dispose()
        photos.ForEach(AddressOf File.Delete)
    End Sub

    ''' <summary>
    ''' Records the new PNG for deletion and returns its path, which is the last entry just added.
    ''' </summary>
    Private Function Photo(ByVal width As Integer, ByVal height As Integer, ByVal seed As Integer) As String
        photos.Add(MakePhoto(width, height, seed))
        Return photos.Last()
    End Function

    ''' <summary>
    ''' Sets an eye with its button, then clicks the photo at a point of the box.
    ''' </summary>
    Private Sub MarkEye(ByVal eyeButton As Button, ByVal box As PictureBox, ByVal at As Point)
        eyeButton.PerformClick()
        ' OnClick below receives only EventArgs.Empty, so the click position reaches the form only
        ' through the cursor, which is moved over the point first.
        Cursor.Position = box.PointToScreen(at)
        Application.DoEvents()
        ' OnClick is protected, so it is raised through reflection.
        CallPrivate(box, "OnClick", EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub BrowseShowsATallPhotoScaledTo320PixelsHighAndASmallOneAsItIs()
        ChooseFile(form.OpenFileDialog, form.btn_Left, Photo(400, 640, 1))
        ' A 400x640 photo is taller than 320, so the scale is 320/640 = 0.5 and the width becomes
        ' 400 × 0.5 = 200.
        Assert.Equal(New Size(200, 320), form.Picbox_Left.Image.Size)
        Assert.Equal(0.5, GetField(form, "m_scaleLeftPhoto"))
        Assert.True(form.btn_LeftLeft.Enabled)

        ChooseFile(form.OpenFileDialog, form.btn_Right, Photo(150, 200, 2))
        ' A photo 200 pixels high is not above 320, so it is shown at scale 1.0 and its size is
        ' unchanged.
        Assert.Equal(New Size(150, 200), form.Picbox_Right.Image.Size)
        Assert.Equal(1.0, GetField(form, "m_scaleRightPhoto"))

        ' A file that is no photo is not loaded, so its eyes cannot be set.
        Dim notAPhoto As String = Path.GetTempFileName()
        photos.Add(notAPhoto)
        ChooseFile(form.OpenFileDialog, form.btn_Left, notAPhoto)
        Assert.Null(form.Picbox_Left.Image)
        Assert.False(form.btn_LeftLeft.Enabled)
    End Sub

    <Fact>
    Public Sub AMarkedEyeIsKeptInPhotoPixelsUntilReset()
        ChooseFile(form.OpenFileDialog, form.btn_Left, Photo(400, 640, 1))
        MarkEye(form.btn_LeftLeft, form.Picbox_Left, New Point(50, 60))

        ' A box point is divided by the scale to get photo pixels: (50, 60) / 0.5 = (100, 120).
        ' The eye flag returns to 0 once the eye is set.
        Assert.Equal("100, 120", form.txt_LeftLeft.Text)
        Assert.Equal(New Point(100, 120), GetField(form, "m_LeftLeftEyePoint"))
        Assert.Equal(0, GetField(form, "m_setEyeFlag"))
        ' A click at the photo's edge marks the eye there too.
        MarkEye(form.btn_LeftRight, form.Picbox_Left, New Point(1, 1))
        ' (1, 1) / 0.5 = (2, 2).
        Assert.Equal("2, 2", form.txt_LeftRight.Text)

        form.btn_ResetLeft.PerformClick()
        Assert.Equal("", form.txt_LeftLeft.Text)
        Assert.Equal(Point.Empty, GetField(form, "m_LeftLeftEyePoint"))
    End Sub

    <Fact>
    Public Sub CompareShowsTheHighestScoreForTheSamePhotoAndALowerOneForAnother()
        Dim face As String = Photo(300, 400, 1)
        ChooseFile(form.OpenFileDialog, form.btn_Left, face)
        ' The same file on both sides gives the reference score that a different photo must fall
        ' below.
        ChooseFile(form.OpenFileDialog, form.btn_Right, face)
        form.btn_Compare.PerformClick()
        Dim same As Integer = CInt(form.txt_Score.Text)

        ' Seed 4 changes the background shade and widens the eye spacing compared with seed 1.
        ChooseFile(form.OpenFileDialog, form.btn_Right, Photo(300, 400, 4))
        form.btn_Compare.PerformClick()
        Assert.True(CInt(form.txt_Score.Text) < same, form.txt_Score.Text & " is not below " & same)
    End Sub

    <Fact>
    Public Sub SetProbeExtractsTheLeftPhotoWithItsEyesOnlyWhenUseEyesIsChecked()
        ChooseFile(form.OpenFileDialog, form.btn_Left, Photo(400, 640, 1))
        MarkEye(form.btn_LeftLeft, form.Picbox_Left, New Point(60, 100))
        MarkEye(form.btn_LeftRight, form.Picbox_Left, New Point(140, 100))

        ' With chkLeftUseEyes unchecked, the first Int16 of the probe is expected to be 0.
        form.btnSetProbe.PerformClick()
        Dim probe As Byte() = CType(GetField(form, "m_Probe"), Byte())
        Assert.Equal(R1UpgradeUtility.R1Functions.R1Function_TemplateSize(), GetField(form, "m_ProbeSize"))
        Assert.Equal(0, BitConverter.ToInt16(probe, 0))

        form.chkLeftUseEyes.Checked = True
        form.btnSetProbe.PerformClick()
        probe = CType(GetField(form, "m_Probe"), Byte())
        ' The marks (60, 100) and (140, 100) at scale 0.5 become (120, 200) and (280, 200). These
        ' are read as four Int16 values at byte offsets 0, 2, 4 and 6.
        Assert.Equal({120, 200, 280, 200}, Enumerable.Range(0, 4).Select(Function(i) CInt(BitConverter.ToInt16(probe, 2 * i))))
    End Sub

End Class
