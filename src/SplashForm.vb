''' <summary>
''' Borderless, topmost startup window that closes itself 3000 ms after it is first shown.
''' </summary>
Public Class SplashForm

    ''' <summary>
    ''' Builds the whole window in code: sets the form properties, adds five labels, then wires the
    ''' timer's Tick handler and the Shown handler that starts it. Because the timer only starts on
    ''' Shown, a form that is constructed but never shown does not close itself.
    ''' </summary>
    Public Sub New()
        Text = "Simplex Optimizer - Avvio"
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ' The client area is 690 by 370, and every label is 650 wide at x 20, which leaves a
        ' 20-pixel margin on each side (20 + 650 + 20 = 690).
        ClientSize = New Size(690, 370)
        BackColor = Color.FromArgb(16, 36, 59)
        ' It is hidden from the taskbar and kept topmost, so it stays above other windows while
        ' startup continues.
        ShowInTaskbar = False
        TopMost = True

        ' Each label is placed with absolute Bounds, stacked at y 45, 115, 185, 215 and 310, so
        ' resizing the form does not move them.
        Dim title As New Label() With {
            .Text = "SIMPLEX OPTIMIZER",
            .Font = New Font("Segoe UI", 27, FontStyle.Bold),
            .ForeColor = Color.FromArgb(230, 187, 100),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(20, 45, 650, 60)
        }

        Dim subtitle As New Label() With {
            .Text = "Metodo del simplesso a due fasi - Ricerca Operativa",
            .Font = New Font("Segoe UI", 13),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(20, 115, 650, 35)
        }

        Dim designText As New Label() With {
            .Text = "Progettato e sviluppato da",
            .Font = New Font("Segoe UI", 11),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(20, 185, 650, 30)
        }

        Dim author As New Label() With {
            .Text = "Ing. Marco Bianchi",
            .Font = New Font("Segoe UI", 20, FontStyle.Bold),
            .ForeColor = Color.FromArgb(230, 187, 100),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(20, 215, 650, 45)
        }

        Dim credits As New Label() With {
            .Text = "© 2026 Marco Bianchi  |  www.marcobianchi.example",
            .Font = New Font("Segoe UI", 10),
            .ForeColor = Color.Gainsboro,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(20, 310, 650, 25)
        }

        Controls.AddRange(New Control() {title, subtitle, designText, author, credits})

        ' Stopping the timer first means no further tick runs Close again. The timer is disposed
        ' with the form.
        AddHandler closeTimer.Tick,
            Sub(sender, e)
                closeTimer.Stop()
                Close()
            End Sub

        ' Starting the countdown on Shown excludes construction and layout time from the 3
        ' seconds.
        AddHandler Shown,
            Sub(sender, e)
                ' Shown is raised only the first time the form is displayed, so the timer is
                ' started once.
                closeTimer.Start()
            End Sub
    End Sub
End Class
