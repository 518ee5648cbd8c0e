''' <summary>
''' Shows the splash dialog modally, then runs the main window's message loop once it closes.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Using splash As New SplashForm()
            splash.ShowDialog()
        End Using
        Application.Run(New MainForm())
    End Sub
End Module
