Imports SimplessoDueFasi

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests

    ''' <summary>
    ''' Depth-first walk of the whole control tree, adding each control before its own children, so
    ''' result positions follow the Controls order; tests rely on that when they pick controls by
    ''' index, such as the second NumericUpDown or the first DataGridView.
    ''' </summary>
    Private Shared Function All(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(All(Of T)(child))
        Next
        Return found
    End Function

    Private Shared Function ButtonNamed(parent As Control, text As String) As Button
        ' Single throws when no button, or more than one, carries this caption, so a renamed or
        ' duplicated button fails the test here.
        Return All(Of Button)(parent).Single(Function(b) b.Text = text)
    End Function

    ''' <summary>Clicks, lets inspect see the modal window that opens, then closes it.</summary>
    Private Shared Sub WithModal(click As Button, inspect As Action(Of Form))
        ' A modal window keeps PerformClick from returning until the window closes, so it is found
        ' from inside its own message loop by this timer, which polls every 200 ms.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' Any open form other than the one owning the clicked button is
                                   ' taken as the modal window.
                                   Dim modal = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot click.FindForm())
                                   ' The window may not be up yet; the next tick tries again.
                                   If modal Is Nothing Then Return
                                   ' Stopped before inspect runs, so a slow inspection or the
                                   ' closing cannot lead to a second tick handling the same
                                   ' window.
                                   t.Stop()
                                   inspect(modal)
                                   ' Closing ends the modal loop and lets PerformClick return; if
                                   ' the click opens nothing, PerformClick returns at once and
                                   ' disposing the timer ends the polling.
                                   modal.Close()
                               End Sub
            t.Start()
            click.PerformClick()
        End Using
    End Sub

    Private Shared Function OpenMain() As MainForm
        Dim form As New MainForm()
        form.Show()
        ' Lets the messages queued by Show be handled before the test reads or changes controls.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function ResultLabel(form As Form) As Label
        ' After a solve the result label starts with "Esito", but after "Crea tabella" it is
        ' cleared to an empty string, so an empty auto-size label must match too.
        Return All(Of Label)(form).Single(Function(l) l.Text.StartsWith("Esito") OrElse (l.AutoSize AndAlso l.Text = ""))
    End Function

    <Fact>
    Public Sub SplashClosesItselfAfterBeingShown()
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Using splash As New SplashForm()
            splash.ShowDialog()
            Assert.False(splash.Visible)
        End Using
        ' ShowDialog returns only once the splash has closed itself, so the elapsed time must lie
        ' between 2.5 and 15 seconds.
        Assert.InRange(watch.ElapsedMilliseconds, 2500, 15000)
    End Sub

    <Fact>
    Public Sub ExampleSolvesToThirtySixAndLogIsCopied()
        Using form = OpenMain()
            ButtonNamed(form, "Carica esempio").PerformClick()
            ButtonNamed(form, "RISOLVI").PerformClick()
            Assert.Equal("Esito: Ottimo | Z = 36", ResultLabel(form).Text)
            Dim log = All(Of TextBox)(form).Single(Function(b) b.Multiline)
            Assert.Contains("--- Iterazione 1 ---", log.Text)
            Assert.Contains("x1 = 2", log.Text)
            Assert.Contains("x2 = 6", log.Text)

            ButtonNamed(form, "Copia passaggi").PerformClick()
            Assert.Equal(log.Text, Clipboard.GetText())

            ' Lowering the count without "Crea tabella" still solves the three rows shown.
            All(Of NumericUpDown)(form)(1).Value = 2
            ButtonNamed(form, "RISOLVI").PerformClick()
            Assert.Equal("Esito: Ottimo | Z = 36", ResultLabel(form).Text)
        End Using
    End Sub

    <Fact>
    Public Sub CreateTableBuildsEmptyGridsAndClearsResult()
        Using form = OpenMain()
            ' Solving first leaves a result and a log for "Crea tabella" to clear.
            ButtonNamed(form, "RISOLVI").PerformClick()
            Dim counters = All(Of NumericUpDown)(form)
            counters(0).Value = 3
            counters(1).Value = 2
            ButtonNamed(form, "Crea tabella").PerformClick()

            Dim grids = All(Of DataGridView)(form)
            ' With 3 variables and 2 constraints, the objective grid has 3 columns and the
            ' constraint grid has 3 coefficients plus sign plus right-hand side, so 5 columns; new
            ' cells hold "0" and the sign "<=".
            Assert.Equal(3, grids(0).Columns.Count)
            Assert.Equal("0", grids(0).Rows(0).Cells(2).Value)
            Assert.Equal(5, grids(1).Columns.Count)
            Assert.Equal(2, grids(1).Rows.Count)
            Assert.Equal({"0", "0", "0", "<=", "0"}, grids(1).Rows(1).Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value)))
            Assert.Equal("Termine noto", grids(1).Columns(4).HeaderText)
            Assert.Equal("", ResultLabel(form).Text)
            Assert.Equal("", All(Of TextBox)(form).Single(Function(b) b.Multiline).Text)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewFollowsCoefficientAndDirection()
        Using form = OpenMain()
            Dim preview = All(Of Label)(form).Single(Function(l) l.Text.Contains("Z = "))
            All(Of DataGridView)(form)(0).Rows(0).Cells(1).Value = "7"
            ' The preview changes as soon as the cell is set, with no button press; the 3 for x1
            ' is already in the starting data.
            Assert.Equal("Massimizza  Z = 3·x1 + 7·x2", preview.Text)
            ' Index 1 of the only ComboBox switches the direction from maximise to minimise.
            All(Of ComboBox)(form).Single().SelectedIndex = 1
            Assert.Equal("Minimizza  Z = 3·x1 + 7·x2", preview.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WarningsAndAboutBoxOpen()
        Using form = OpenMain()
            ' A non-numeric coefficient makes RISOLVI open a window captioned "Errore dati" rather
            ' than solve.
            All(Of DataGridView)(form)(1).Rows(0).Cells(0).Value = "abc"
            Dim caption As String = Nothing
            WithModal(ButtonNamed(form, "RISOLVI"), Sub(box) caption = box.Text)
            Assert.Equal("Errore dati", caption)

            WithModal(ButtonNamed(form, "Informazioni su"), Sub(box) caption = box.Text)
            Assert.Equal("Informazioni su", caption)
        End Using
    End Sub

    <Fact>
    Public Sub GuideShowsSolverSourceAndCopiesSelectedTab()
        Using form = OpenMain()
            Dim full As String = Nothing, solve As String = Nothing, copied As String = Nothing
            WithModal(ButtonNamed(form, "Algoritmo in metalinguaggio"),
                      Sub(guide)
                          Dim tabs = All(Of TabControl)(guide).Single()
                          ' Reads the text of the first control on the tab with the given title.
                          Dim text = Function(title As String) tabs.TabPages.Cast(Of TabPage)().Single(Function(p) p.Text = title).Controls(0).Text
                          full = text("VB.NET - Codice completo")
                          solve = text("VB.NET - Risolvi (Solve)")
                          ' The tab at index 3 must be "VB.NET - Risolvi (Solve)", since the
                          ' copied text has to equal solve.
                          tabs.SelectedIndex = 3
                          ButtonNamed(guide, "Copia testo scheda").PerformClick()
                          copied = Clipboard.GetText()
                      End Sub)
            Assert.Contains("Public NotInheritable Class SimplexSolver", full)
            Assert.Contains("Private Function Failure(message As String) As SolverResult", full)
            Assert.StartsWith("METODO RISOLVI (Solve) - CODICE ORIGINALE DEL PROGRAMMA", solve)
            Assert.Contains("    Public Function Solve(p As LinearProblem) As SolverResult", solve)
            Assert.EndsWith("Return Failure(""Errore: "" & ex.Message)" & vbCrLf & "        End Try" & vbCrLf & "    End Function", solve)
            Assert.Equal(solve, copied)
        End Using
    End Sub
End Class
