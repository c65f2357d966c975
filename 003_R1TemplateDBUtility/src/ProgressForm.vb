Partial Public Class ProgressForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Clamps to 0-100, the bar's default range, since Value throws outside Minimum to Maximum.
    ''' </summary>
    Public Sub Progress(ByVal progress As Short)
        If progress > 100 Then
            Me.ProgressBar.Value = 100
        ElseIf progress < 0 Then
            Me.ProgressBar.Value = 0
        Else
            Me.ProgressBar.Value = progress
        End If
    End Sub

End Class
