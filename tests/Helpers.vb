<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Photos made for the tests, and the reflection that reaches a form's private members.
''' </summary>
Module Helpers

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' Writes a PNG of the given size: a face-like drawing whose shade and eye spacing follow seed.
    ''' </summary>
    Function MakePhoto(ByVal width As Integer, ByVal height As Integer, ByVal seed As Integer) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
        Using bmp As New Bitmap(width, height), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(40 * seed Mod 255, 90, 160))
            g.FillEllipse(Brushes.Bisque, width \ 5, height \ 6, width * 3 \ 5, height * 2 \ 3)
            g.FillEllipse(Brushes.Black, width \ 3 - seed * 4, height \ 3, 12, 8)
            g.FillEllipse(Brushes.Black, width * 2 \ 3 + seed * 4, height \ 3, 12, 8)
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' clsPMObjectDB on the DSN "Mugshot" with the login that frmMain uses.
    ''' </summary>
    Function ObjectsOnMugshot() As R1SmtUpgradeUtility.clsPMObjectDB
        Return New R1SmtUpgradeUtility.clsPMObjectDB() With {.DSN = "Mugshot", .DBUserName = "PELLETO", .DBPassword = "<password>", .Site = "S1", .UserName = "tester"}
    End Function

    Function GetField(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, Flags).GetValue(target)
    End Function

    Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Clicks browse, and answers the file dialog that it opens with path, then closes any message
    ''' box that follows, as a user would.
    ''' </summary>
    Sub ChooseFile(ByVal dialog As OpenFileDialog, ByVal browse As Button, ByVal path As String)
        Dim answer As New Timer() With {.Interval = 300}
        Dim answered As Boolean = False
        AddHandler answer.Tick, Sub()
                                    If answered Then
                                        Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
                                        Return
                                    End If
                                    answered = True
                                    CType(GetType(FileDialog).GetField("fileNameComboBox", Flags).GetValue(dialog), ComboBox).Text = path
                                    CType(GetType(FileDialog).GetField("openSaveButton", Flags).GetValue(dialog), Button).PerformClick()
                                End Sub
        ' The dialog opens in an empty folder: Mono's dialog makes thumbnails of the photos in the
        ' folder it shows, and one answered while it does so never closes.
        dialog.FileName = ""
        dialog.InitialDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "BackEnd.Tests.dialog")).FullName
        answer.Start()
        browse.PerformClick()
        answer.Dispose()
    End Sub

End Module
