''' <summary>
''' Main form of the tool. An eye point with X or Y equal to 0 counts as unset: it is not drawn and
''' not passed to extraction.
''' </summary>
Public Class Form1
    ' These are variables that may be useful
    Private m_filenameLeft As String                                      ' Filename of left photo
    Private m_filenameRight As String                                     ' Filename of right photo
    Private m_BMP1 As Bitmap                                 ' First bitmap file to compare
    Private m_BMP2 As Bitmap                                 ' Second bitmap file to compare

    ''' <summary>
    ''' Display size divided by file size: 1.0 for photos up to 320 pixels tall, otherwise below 1.
    ''' It stays 0 until the first load, but the eye buttons are disabled until then, so the click
    ''' handlers never divide by 0.
    ''' </summary>
    Private m_scaleLeftPhoto As Double                         ' Zoom scale of left photo
    Private m_scaleRightPhoto As Double                        ' Zoom scale of right photo 

    Private Const SET_EYE_NONE As Integer = 0
    Private Const SET_EYE_LEFTLEFT As Integer = 1
    Private Const SET_EYE_LEFTRIGHT As Integer = 2
    Private Const SET_EYE_RIGHTLEFT As Integer = 3
    Private Const SET_EYE_RIGHTRIGHT As Integer = 4
    ''' <summary>
    ''' Stored in the photo's own pixels, not in the scaled display pixels.
    ''' </summary>
    Private m_LeftLeftEyePoint As Point
    Private m_LeftRightEyePoint As Point
    Private m_RightLeftEyePoint As Point
    Private m_RightRightEyePoint As Point

    ''' <summary>
    ''' While this is not SET_EYE_NONE, a pick is pending. Browse and Compare do nothing, so the
    ''' next click lands on the photo the mode was set for.
    ''' </summary>
    Private m_setEyeFlag As Integer = SET_EYE_NONE

    Private m_Probe() As Byte                              ' Probe template
    Private m_ProbeSize As Integer                                      ' Size of probe template 
    Private m_Gallery() As Byte                            ' Gallery template
    Private m_GallerySize As Integer                                      ' Size of gallery template

    Private Sub btn_Left_Click(sender As System.Object, e As System.EventArgs) Handles btn_Left.Click
        ' Check if setting the eye location, return if true
        If m_setEyeFlag <> SET_EYE_NONE Then
            Return
        End If

        ' Set the picture
        If Picbox_Left.Image IsNot Nothing Then Picbox_Left.Image.Dispose()
        Picbox_Left.Image = Nothing

        ' Allow user to pick a file
        If (OpenFileDialog.ShowDialog() = DialogResult.OK) Then
            ' 1. Save the filename of position one
            m_filenameLeft = OpenFileDialog.FileName

            ' 3. Load the photo
            LoadFile(m_filenameLeft, Picbox_Left, m_scaleLeftPhoto)

            ' 4. If photo is loaded, turn on the set eye buttons
            btn_LeftLeft.Enabled = Picbox_Left.Image IsNot Nothing
            btn_LeftRight.Enabled = Picbox_Left.Image IsNot Nothing

            ' 5. Blank out the left eye locations
            txt_LeftLeft.Text = ""
            txt_LeftRight.Text = ""
            ' Drops the highlight in case a pick was started on this box before the new photo was
            ' loaded.
            Picbox_Left.BorderStyle = BorderStyle.None

            ' Also reset the eye variables for the left photo
            m_LeftLeftEyePoint.X = 0
            m_LeftLeftEyePoint.Y = 0
            m_LeftRightEyePoint.X = 0
            m_LeftRightEyePoint.Y = 0

        End If

    End Sub

    Private Sub btn_Right_Click(sender As System.Object, e As System.EventArgs) Handles btn_Right.Click
        ' 1. Check if setting the eye location, return if true
        If m_setEyeFlag <> SET_EYE_NONE Then
            Return
        End If

        ' 2. Set the picture
        If Picbox_Right.Image IsNot Nothing Then Picbox_Right.Image.Dispose()
        Picbox_Right.Image = Nothing

        ' 3. Allow user to pick a file
        If (OpenFileDialog.ShowDialog() = DialogResult.OK) Then
            ' 4. Save the filename
            m_filenameRight = OpenFileDialog.FileName

            ' 5. Load the photo
            LoadFile(m_filenameRight, Picbox_Right, m_scaleRightPhoto)

            ' 6. If photo is loaded, turn on the set eye buttons
            btn_RightLeft.Enabled = Picbox_Right.Image IsNot Nothing
            btn_RightRight.Enabled = Picbox_Right.Image IsNot Nothing

            ' 7. Blank out the right eye locations
            txt_RightLeft.Text = ""
            txt_RightRight.Text = ""
            Picbox_Right.BorderStyle = BorderStyle.None

            ' Also reset the eye variables for the right photo
            m_RightLeftEyePoint.X = 0
            m_RightLeftEyePoint.Y = 0
            m_RightRightEyePoint.X = 0
            m_RightRightEyePoint.Y = 0

        End If

    End Sub

    Private Sub btn_Compare_Click(sender As System.Object, e As System.EventArgs) Handles btn_Compare.Click

        '' Define the score
        Dim i As Integer
        Dim j As Integer
        ' The string is built to the same 200 characters that are passed as the limit to
        ' GetLastError below.
        Dim lastError As String = ""
        For j = 1 To 200
            lastError = lastError + " "
        Next
        Dim Score As Integer = 0

        ' Check if setting the eye location, return if true
        If m_setEyeFlag <> SET_EYE_NONE Then
            Return
        End If

        ' Both photos must have been chosen. Compare sends the raw file bytes; eye points are not
        ' used here.
        If (String.IsNullOrEmpty(m_filenameLeft) Or String.IsNullOrEmpty(m_filenameRight)) Then
            Return
        End If

        Dim r1photo2() As Byte                            ' Byte array for second photo
        Dim brReaderRight As System.IO.BinaryReader       ' BinaryReader object to read the right photo
        Dim sizeRight As Integer                          ' Length of file for right photo
        Try
            ' 1. Attempt to read the right photo
            brReaderRight = New System.IO.BinaryReader(System.IO.File.OpenRead(m_filenameRight))
            sizeRight = CInt(brReaderRight.BaseStream.Length)
            ' ReDim takes the upper bound, so the array holds sizeRight + 1 bytes. Only sizeRight
            ' is passed on as the length.
            ReDim r1photo2(sizeRight)
            brReaderRight.Read(r1photo2, 0, sizeRight)
            brReaderRight.Close()

        Catch ex As Exception
            ' a. Display the error
            MsgBox("ERROR: " + ex.ToString())
            Return
        End Try


        Dim r1photo1() As Byte                            ' Byte array for first photo
        Dim brReaderLeft As System.IO.BinaryReader        ' BinaryReader object to read the left photo
        Dim sizeLeft As Integer                           ' Length of file for left photo
        Try
            ' 1. Attempt to read the left photo
            brReaderLeft = New System.IO.BinaryReader(System.IO.File.OpenRead(m_filenameLeft))
            sizeLeft = CInt(brReaderLeft.BaseStream.Length)
            ReDim r1photo1(sizeLeft)
            brReaderLeft.Read(r1photo1, 0, sizeLeft)
            brReaderLeft.Close()
        Catch ex As Exception
            ' a. Display the error
            MsgBox("ERROR: " + ex.ToString())
            Return
        End Try

        Cursor.Current = Cursors.WaitCursor

        ' Call the R1Function_Compare function
        i = R1Functions.R1Function_Compare(r1photo1, sizeLeft, r1photo2, sizeRight, Score)
        Cursor.Current = Cursors.Arrow

        ' Output the results
        If (i <> 0) Then
            R1Functions.R1Function_GetLastError(lastError, 200)
            MsgBox("Template Compare Error: " + lastError)
        Else
            txt_Score.Text = Score.ToString
        End If

    End Sub

    ''' <summary>
    ''' Method loads a file to the picture box, scaling only if needed and return the zoom factor of the photo
    ''' </summary>
    ''' <param name="fileName">String: Filename to load</param>
    ''' <param name="picbox">PictureBox: PictureBox on the form to load</param>
    ''' <param name="scale">Double: Returns the scale of the photo in the picturebox</param>
    Private Sub LoadFile(ByVal fileName As String, ByRef picbox As PictureBox, ByRef scale As Double)

        ' Clear the score and reset the scale
        txt_Score.Text = ""
        ' Set before any early return, so a blank name or a failed load leaves the scale at 1.0.
        scale = 1.0

        ' 1. If the file name is blank, return
        If fileName = Nothing Then Return

        ' 4. Clear the picturebox
        If picbox.Image IsNot Nothing Then picbox.Image.Dispose()
        picbox.Image = Nothing

        ' 5. Set cursor to waitcursor
        Cursor.Current = Cursors.WaitCursor

        Try
            ' 2. Range variables for scaling
            Dim numCols As Integer
            Dim numRows As Integer

            ' 6. Create binaryreader (BinaryReader) to read the photo
            Dim brReader As System.IO.BinaryReader
            Try
                brReader = New System.IO.BinaryReader(System.IO.File.OpenRead(fileName))
            Catch ex As Exception
                ' a. Display the error
                MsgBox("ERROR: " + ex.ToString())
                Return
            End Try

            ' 7. Get the length of the file
            Dim sizePhoto As Integer = CInt(brReader.BaseStream.Length)
            Dim filePhoto(sizePhoto) As Byte
            brReader.Read(filePhoto, 0, sizePhoto)
            brReader.Close()

            ' 8. Create an image object
            Dim bmpPhoto As Image = Image.FromStream(New System.IO.MemoryStream(filePhoto))

            ' Calculate the zoom factor so the image fits on screen.
            With bmpPhoto
                numRows = .Height
                numCols = .Width

                ' a. If image is too big vertically, then scale
                If (numRows > 320) Then
                    ' i. If too big, scale the image
                    scale = 320 / numRows
                    numRows = 320
                    numCols = numCols * scale
                End If

                ' 9. Display the photo (zoom only if necessary)
                picbox.Image = .GetThumbnailImage(numCols, numRows, Nothing, IntPtr.Zero)

                Cursor.Current = Cursors.Arrow

            End With
            bmpPhoto.Dispose()

        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            MsgBox("Photo File Not Loaded", MsgBoxStyle.Exclamation)
        End Try


    End Sub

    Private Sub Picbox_Left_Click(sender As System.Object, e As System.EventArgs) Handles Picbox_Left.Click
        ' 1. If user is not setting an eye location, then exit
        If Not (m_setEyeFlag = SET_EYE_LEFTLEFT Or m_setEyeFlag = SET_EYE_LEFTRIGHT) Then
            Return
        End If

        ' 1. Get the point clicked
        Dim p As Point
        ' Click passes no coordinates, so the current cursor position is converted into the box's
        ' coordinates.
        p = Picbox_Left.PointToClient(MousePosition)

        ' 2. Set the point
        Dim x As Integer
        Dim y As Integer
        ' Converts display pixels back to photo pixels. Example: with a scale of 0.5, a click at
        ' (100, 60) is stored as (200, 120).
        x = CInt(p.X / m_scaleLeftPhoto)
        y = CInt(p.Y / m_scaleLeftPhoto)
        If (m_setEyeFlag = SET_EYE_LEFTLEFT) Then
            txt_LeftLeft.Text = x.ToString + ", " + y.ToString
            m_LeftLeftEyePoint.X = x
            m_LeftLeftEyePoint.Y = y
        Else
            txt_LeftRight.Text = x.ToString + ", " + y.ToString
            m_LeftRightEyePoint.X = x
            m_LeftRightEyePoint.Y = y
        End If
        m_setEyeFlag = SET_EYE_NONE
        Picbox_Left.Cursor = Cursors.Arrow
        lbl_Instructions.Text = ""

        ' 3. Redraw the photo with the eye points
        Picbox_Left.BorderStyle = BorderStyle.None
        RefreshLeftPhoto()

    End Sub

    Private Sub Picbox_Right_Click(sender As System.Object, e As System.EventArgs) Handles Picbox_Right.Click
        ' 1. If user is not setting an eye location, then exit
        If Not (m_setEyeFlag = SET_EYE_RIGHTLEFT Or m_setEyeFlag = SET_EYE_RIGHTRIGHT) Then
            Return
        End If

        ' 1. Get the point clicked
        Dim p As Point
        p = Picbox_Right.PointToClient(MousePosition)

        ' 2. Set the point
        Dim x As Integer
        Dim y As Integer
        x = CInt(p.X / m_scaleRightPhoto)
        y = CInt(p.Y / m_scaleRightPhoto)
        If (m_setEyeFlag = SET_EYE_RIGHTLEFT) Then
            txt_RightLeft.Text = x.ToString + ", " + y.ToString
            m_RightLeftEyePoint.X = x
            m_RightLeftEyePoint.Y = y
        Else
            txt_RightRight.Text = x.ToString + ", " + y.ToString
            m_RightRightEyePoint.X = x
            m_RightRightEyePoint.Y = y
        End If
        m_setEyeFlag = SET_EYE_NONE
        Picbox_Right.Cursor = Cursors.Arrow

        ' 3. Clear instructions
        lbl_Instructions.Text = ""

        ' 4. Redraw the photo with the eye points
        Picbox_Right.BorderStyle = BorderStyle.None
        RefreshRightPhoto()

    End Sub

    ''' <summary>
    ''' Reloads the file from disk so earlier marks, which were written into the bitmap, disappear
    ''' before the current points are drawn again.
    ''' </summary>
    Private Sub RefreshLeftPhoto()

        ' 1. Check if left file has been selected, if not exit
        If m_filenameLeft = Nothing Then Return
        If m_filenameLeft.Length < 1 Then Return

        ' 2. Reload the left photo
        LoadFile(m_filenameLeft, Picbox_Left, m_scaleLeftPhoto)

        ' 3. Draw the left eyes
        If (m_LeftLeftEyePoint.X <> 0 And (m_LeftLeftEyePoint.Y <> 0)) Then
            DrawEyePoint(Picbox_Left, CInt(m_LeftLeftEyePoint.X * m_scaleLeftPhoto), CInt(m_LeftLeftEyePoint.Y * m_scaleLeftPhoto))
        End If
        If (m_LeftRightEyePoint.X <> 0 And (m_LeftRightEyePoint.Y <> 0)) Then
            DrawEyePoint(Picbox_Left, CInt(m_LeftRightEyePoint.X * m_scaleLeftPhoto), CInt(m_LeftRightEyePoint.Y * m_scaleLeftPhoto))
        End If
    End Sub

    Private Sub RefreshRightPhoto()

        ' 1. Check if right file has been selected, if not exit
        If m_filenameRight = Nothing Then Return
        If m_filenameRight.Length < 1 Then Return

        ' 2. Reload the right photo
        LoadFile(m_filenameRight, Picbox_Right, m_scaleRightPhoto)

        ' 3. Draw the right eyes
        If (m_RightLeftEyePoint.X <> 0 And (m_RightLeftEyePoint.Y <> 0)) Then
            DrawEyePoint(Picbox_Right, CInt(m_RightLeftEyePoint.X * m_scaleRightPhoto), CInt(m_RightLeftEyePoint.Y * m_scaleRightPhoto))
        End If
        If (m_RightRightEyePoint.X <> 0 And (m_RightRightEyePoint.Y <> 0)) Then
            DrawEyePoint(Picbox_Right, CInt(m_RightRightEyePoint.X * m_scaleRightPhoto), CInt(m_RightRightEyePoint.Y * m_scaleRightPhoto))
        End If

    End Sub

    ''' <summary>
    ''' Draws a 5x5 plus-shaped mark centred on x, y, in display pixels. Of the nine pixels, only
    ''' those inside the image are set, so a point near an edge is drawn in part. The box's image
    ''' must be a Bitmap for the cast to succeed.
    ''' </summary>
    Private Sub DrawEyePoint(ByRef pbox As PictureBox, ByVal x As Integer, ByVal y As Integer)

        ' Set the pixel to orange, 2 pixels either side

        ' 1. Get the bitmap of the photo
        Dim bmp As Bitmap
        bmp = CType(pbox.Image, Bitmap)

        ' 2. Set the bitmap color at the location specified by x,y
        Dim inside As New Rectangle(0, 0, bmp.Width, bmp.Height)
        If inside.Contains(x, y) Then bmp.SetPixel(x, y, Color.OrangeRed)
        If inside.Contains(x - 1, y) Then bmp.SetPixel(x - 1, y, Color.OrangeRed)
        If inside.Contains(x - 2, y) Then bmp.SetPixel(x - 2, y, Color.OrangeRed)
        If inside.Contains(x + 1, y) Then bmp.SetPixel(x + 1, y, Color.OrangeRed)
        If inside.Contains(x + 2, y) Then bmp.SetPixel(x + 2, y, Color.OrangeRed)
        If inside.Contains(x, y - 1) Then bmp.SetPixel(x, y - 1, Color.OrangeRed)
        If inside.Contains(x, y - 2) Then bmp.SetPixel(x, y - 2, Color.OrangeRed)
        If inside.Contains(x, y + 1) Then bmp.SetPixel(x, y + 1, Color.OrangeRed)
        If inside.Contains(x, y + 2) Then bmp.SetPixel(x, y + 2, Color.OrangeRed)

    End Sub


    Private Sub btn_LeftLeft_Click(sender As System.Object, e As System.EventArgs) Handles btn_LeftLeft.Click
        lbl_Instructions.Text = "Move cursor over Left Photo's left eye and click."
        m_setEyeFlag = SET_EYE_LEFTLEFT
        Me.Picbox_Left.Cursor = Cursors.Cross
        ' The sunken border shows which photo is waiting for the click. The other box's highlight
        ' is cleared in case a pick was pending there.
        Me.Picbox_Left.BorderStyle = BorderStyle.Fixed3D
        Me.Picbox_Right.BorderStyle = BorderStyle.None
        ' Repaints now, so the instructions and border show before the user moves to the photo.
        Me.Refresh()
    End Sub

    Private Sub btn_LeftRight_Click(sender As System.Object, e As System.EventArgs) Handles btn_LeftRight.Click
        lbl_Instructions.Text = "Move cursor over Left Photo's right eye and click."
        m_setEyeFlag = SET_EYE_LEFTRIGHT
        Me.Picbox_Left.Cursor = Cursors.Cross
        Me.Picbox_Left.BorderStyle = BorderStyle.Fixed3D
        Me.Picbox_Right.BorderStyle = BorderStyle.None
        Me.Refresh()
    End Sub

    Private Sub btn_RightLeft_Click(sender As System.Object, e As System.EventArgs) Handles btn_RightLeft.Click
        lbl_Instructions.Text = "Move cursor over Right Photo's left eye and click."
        m_setEyeFlag = SET_EYE_RIGHTLEFT
        Me.Picbox_Right.Cursor = Cursors.Cross
        Me.Picbox_Right.BorderStyle = BorderStyle.Fixed3D
        Me.Picbox_Left.BorderStyle = BorderStyle.None
        Me.Refresh()
    End Sub

    Private Sub btn_RightRight_Click(sender As System.Object, e As System.EventArgs) Handles btn_RightRight.Click
        lbl_Instructions.Text = "Move cursor over Right Photo's right eye and click."
        m_setEyeFlag = SET_EYE_RIGHTRIGHT
        Me.Picbox_Right.Cursor = Cursors.Cross
        Me.Picbox_Right.BorderStyle = BorderStyle.Fixed3D
        Me.Picbox_Left.BorderStyle = BorderStyle.None
        Me.Refresh()
    End Sub

    Private Sub btn_ResetLeft_Click(sender As System.Object, e As System.EventArgs) Handles btn_ResetLeft.Click
        ' 1. Reset the left eyes
        m_LeftLeftEyePoint.X = 0
        m_LeftLeftEyePoint.Y = 0
        txt_LeftLeft.Text = ""
        m_LeftRightEyePoint.X = 0
        m_LeftRightEyePoint.Y = 0
        txt_LeftRight.Text = ""

        ' 2. Refresh the left
        RefreshLeftPhoto()

    End Sub


    Private Sub btn_ResetRight_Click(sender As System.Object, e As System.EventArgs) Handles btn_ResetRight.Click
        ' 1. Reset the right eyes
        m_RightLeftEyePoint.X = 0
        m_RightLeftEyePoint.Y = 0
        txt_RightLeft.Text = ""
        m_RightRightEyePoint.X = 0
        m_RightRightEyePoint.Y = 0
        txt_RightRight.Text = ""

        ' 2. Refresh the right
        RefreshRightPhoto()
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' 1. Call the R1Function_Initialize function
        R1Functions.R1Function_Initialize()

        ' 2. Allocate the Probe byte array
        ReDim Me.m_Probe(R1Functions.R1Function_TemplateSize())

        ' 3. Allocate the Gallery byte array
        ReDim Me.m_Gallery(R1Functions.R1Function_TemplateSize())

    End Sub

    Private Sub btnSetProbe_Click(sender As System.Object, e As System.EventArgs) Handles btnSetProbe.Click

        ' Variables to read the file and get the length of the file
        Dim photo() As Byte
        Dim photoBR As IO.BinaryReader
        Dim photoLen As Integer

        ' Buffer for the last error
        Dim myErr As String = ""
        Dim t As Integer
        For t = 1 To 200
            myErr = myErr + " "
        Next

        ' Attempt to read the left photo
        Try
            ' If no left photo has been loaded, File.Open throws here and the message box shows
            ' the exception.
            photoBR = New System.IO.BinaryReader(System.IO.File.OpenRead(m_filenameLeft))
        Catch ex As Exception
            ' a. Display the error
            MsgBox("ERROR: " + ex.ToString())
            Return
        End Try

        ' Read the photo and save the length
        photoLen = CInt(photoBR.BaseStream.Length)
        ReDim photo(photoLen)
        photoBR.Read(photo, 0, photoLen)
        photoBR.Close()

        '' Call the extract method 
        '' 1. Get the extract type:
        Dim useEye As Boolean = False
        ' Eye-based extraction runs only when the box is checked and all four coordinates are
        ' nonzero. Otherwise the photo is extracted without eyes, and no message is shown.
        If chkLeftUseEyes.Checked Then useEye = True
        Dim leftEyeX As Integer
        Dim leftEyeY As Integer
        Dim rightEyeX As Integer
        Dim rightEyeY As Integer
        If useEye Then
            ' Check if eyes have been set, read them into the variables
            If ((m_LeftLeftEyePoint.X <> 0) And (m_LeftLeftEyePoint.Y <> 0) And (m_LeftRightEyePoint.X <> 0) And (m_LeftRightEyePoint.Y <> 0)) Then
                ' Note that useEye is already set to TRUE
                leftEyeX = m_LeftLeftEyePoint.X
                leftEyeY = m_LeftLeftEyePoint.Y
                rightEyeX = m_LeftRightEyePoint.X
                rightEyeY = m_LeftRightEyePoint.Y
                useEye = True
            Else
                useEye = False
            End If
        End If

        Dim myResult As Integer = 0
        If useEye Then
            myResult = R1Functions.R1Function_ExtractWithEyes(photo, photoLen, Me.m_Probe, Me.m_ProbeSize, leftEyeX, leftEyeY, rightEyeX, rightEyeY)
        Else
            myResult = R1Functions.R1Function_Extract(photo, photoLen, Me.m_Probe, Me.m_ProbeSize)
        End If

        ' 4. Check the results of the extraction
        If myResult <> 0 Then
            R1Functions.R1Function_GetLastError(myErr, 200)
            MsgBox(myErr)
            Return
        End If

        ' 5. Load the template into the probe
        ' Reset matcher (R1Functions.R1Function_ResetMatcher() function) 
        myResult = R1Functions.R1Function_ResetMatcher(Me.m_Probe, Me.m_ProbeSize)
        If myResult <> 0 Then
            R1Functions.R1Function_GetLastError(myErr, 200)
            MsgBox(myErr)
            Return
        End If

    End Sub

End Class
