''' <summary>
''' R1SmtUpgradeUtility's jobs, through frmMain started in a working folder of the test's own.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()

    Public Sub New()
        Directory.SetCurrentDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(startFolder)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Writes the .ini, with an interval long enough that the timer never ticks in a test.
    ''' </summary>
    Private Sub WriteIni(ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(folder, "R1SmtUpgradeUtility.ini"), {"[Settings]", "Interval=600000"}.Concat(lines))
    End Sub

    <Fact>
    Public Sub StartReadsTheIniAndShowsItsModulusInTheTitle()
        WriteIni("Modulus=3", "D_ID=7")
        Using form As New R1SmtUpgradeUtility.frmMain()
            form.Show()
            Assert.EndsWith(" Mod:3", form.Text)
            Assert.Contains("Initialization complete.", form.txtMessage.Text)
            Assert.Equal("7", GetField(form, "m_D_ID"))
        End Using
        Assert.Equal("State=0", File.ReadAllText(Path.Combine(folder, "R1SmtUpgradeUtility.sta")).Trim())
    End Sub

End Class
