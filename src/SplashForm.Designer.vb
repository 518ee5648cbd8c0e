Partial Class SplashForm
    Inherits Form

    Private ReadOnly closeTimer As New Timer() With {.Interval = 3000}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then closeTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
