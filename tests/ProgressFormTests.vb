''' <summary>
''' Checks that ProgressForm.Progress clamps out-of-range values to the bar's 0–100 bounds and
''' passes in-range values through unchanged.
''' </summary>
Public Class ProgressFormTests

    <Fact>
    Public Sub ProgressClampsToTheBarsRange()
        Using dialog As New R1TemplateDBUtility.ProgressForm()
            dialog.Progress(150)
            Assert.Equal(100, dialog.ProgressBar.Value)
            dialog.Progress(-5)
            Assert.Equal(0, dialog.ProgressBar.Value)
            ' An in-range value stays exact.
            dialog.Progress(42)
            Assert.Equal(42, dialog.ProgressBar.Value)
        End Using
    End Sub

End Class
