''' <summary>
''' Shows ProgressForm and steps it through a few values; 150 is out of range and shows as 100.
''' The dialog stays open until it is closed.
''' </summary>
Module Program

    Sub Main()
        Dim dialog As New ProgressForm()
        dialog.Show()
        For Each value As Short In New Short() {0, 30, 60, 150}
            dialog.Progress(value)
            Application.DoEvents()
            Threading.Thread.Sleep(500)
        Next
        Application.Run(dialog)
    End Sub

End Module
