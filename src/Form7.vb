''' <summary>
''' A splash form that fades itself in, then builds the main window while a progress bar fills, then
''' hands over to that window. The fade-in StartTimer runs first and starts loading when it
''' finishes, Timer1 then fills the bar, and only a full bar reveals the ready button.
''' </summary>
Public Class Form7
    Public Shared mainWindow As MainForm
    Private elapsed As Short = 0

    Private Sub beginLoadingComponents()
        mainWindow = New MainForm
        Timer1.Enabled = True

        ProgressBar1.Visible = True
    End Sub

    Private Sub Form7_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        StartTimer.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' With Maximum 100, each tick adds 10, so the bar fills in ten ticks.
        ProgressBar1.Value += ProgressBar1.Maximum / 10 'number of ticks relies on ProgressBar1.Maximum
        If ProgressBar1.Value >= ProgressBar1.Maximum Then
            Timer1.Enabled = False
            btnReady.Visible = True
        End If
    End Sub

    Private Sub StartTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartTimer.Tick
        elapsed += 1
        ' Ticks 1 through 10 give opacity 0.1 through 1.0.
        Me.Opacity = elapsed * 0.1

        If elapsed >= 10 Then
            StartTimer.Enabled = False
            beginLoadingComponents()
        End If
    End Sub

    Private Sub Panel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint

    End Sub

    Private Sub btnReady_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReady.Click
        Me.Visible = False
        ' mainWindow exists by now, since beginLoadingComponents ran before the button became
        ' visible.
        mainWindow.ShowDialog()
        ' ShowDialog blocks until the main window closes, and this form is only hidden, so the
        ' application is ended explicitly.
        Application.Exit()
    End Sub
End Class
