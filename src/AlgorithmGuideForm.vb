' Builds a help window for a two-phase simplex solver: a title band, six tabs and a button row
' stacked in a three-row table. Five tabs are read-only text boxes filled by shared text builders;
' two of them read the solver's own source from an embedded resource, and one cuts the Solve
' method out of that source. The sixth tab hosts a custom-painted flowchart control inside a
' scrolling panel. The copy button relies on each text tab holding its TextBox as its first child
' control, and the Navy colour is shared by the form and the nested flowchart painter.
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class AlgorithmGuideForm
    Inherits Form

    ''' <summary>
    ''' Shared theme colours. Navy is also read by the nested flowchart class for its title text and
    ''' terminal nodes.
    ''' </summary>
    Private Shared ReadOnly Navy As Color = Color.FromArgb(19, 43, 70)
    Private Shared ReadOnly Gold As Color = Color.FromArgb(230, 183, 85)

    Public Sub New()
        Text = "Algoritmo del Simplesso a due fasi - Metalinguaggio"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1050, 780)
        MinimumSize = New Size(700, 500)
        Font = New Font("Segoe UI", 10)
        BackColor = Color.White

        ' Three rows: a 64-pixel title band, a row that takes all remaining height for the tabs,
        ' and a 52-pixel button strip. Resizing the window changes only the middle row.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .RowCount = 3,
            .ColumnCount = 1,
            .Padding = New Padding(12)
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        Controls.Add(root)

        Dim title As New Label() With {
            .Text = "SIMPLEX OPTIMIZER  |  Guida all'algoritmo",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Navy,
            .ForeColor = Gold,
            .Font = New Font("Segoe UI", 17, FontStyle.Bold),
            .Padding = New Padding(16, 0, 0, 0)
        }
        root.Controls.Add(title, 0, 0)

        ' Tabs appear in the order they are added here. GetSolveCode calls GetFullSolverCode
        ' itself, so the embedded resource is opened twice while the form is built.
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        AddPage(tabs, "Descrizione teorica", TheoryText())
        AddPage(tabs, "Algoritmo (pseudocodice)", PseudocodeText(), True)
        AddFlowchartPage(tabs)
        AddPage(tabs, "VB.NET - Risolvi (Solve)", GetSolveCode(), True)
        AddPage(tabs, "VB.NET - Codice completo", GetFullSolverCode(), True)
        AddPage(tabs, "Passaggi e casi particolari", StepsText())
        root.Controls.Add(tabs, 0, 1)

        ' With RightToLeft flow the first control added sits at the far right, so Close ends up
        ' rightmost and the copy button sits to its left.
        Dim bottomPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft
        }
        Dim btnCopy As New Button() With {.Text = "Copia testo scheda", .Width = 170, .Height = 34}
        ' Copies the visible tab's text. Only pages built by AddPage have a TextBox as
        ' Controls(0). On the flowchart tab the first child is a Panel, so TryCast gives Nothing
        ' and nothing is copied.
        AddHandler btnCopy.Click, Sub(sender As Object, e As EventArgs)
                                      Dim selected As TabPage = tabs.SelectedTab
                                      If selected IsNot Nothing AndAlso selected.Controls.Count > 0 Then
                                          Dim box As TextBox = TryCast(selected.Controls(0), TextBox)
                                          If box IsNot Nothing Then Clipboard.SetText(box.Text)
                                      End If
                                  End Sub
        Dim btnClose As New Button() With {.Text = "Chiudi", .Width = 115, .Height = 34}
        AddHandler btnClose.Click, Sub() Me.Close()
        bottomPanel.Controls.Add(btnClose)
        bottomPanel.Controls.Add(btnCopy)
        root.Controls.Add(bottomPanel, 0, 2)
    End Sub

    ''' <summary>
    ''' Each tab holds exactly one docked read-only TextBox, which the copy handler depends on.
    ''' Monospace pages (pseudocode and source) turn off word wrap, so code lines keep their
    ''' indentation and scroll horizontally instead.
    ''' </summary>
    Private Shared Sub AddPage(tabs As TabControl, title As String, content As String, Optional monospace As Boolean = False)
        Dim page As New TabPage(title) With {.BackColor = Color.White}
        Dim box As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Both,
            .WordWrap = Not monospace,
            .BackColor = Color.White,
            .ForeColor = Navy,
            .BorderStyle = BorderStyle.None
        }
        box.Font = If(monospace, New Font("Consolas", 10), New Font("Segoe UI", 11))
        ' Text is normalized here, so every builder can return any line-ending style.
        box.Text = NormalizeLineEndings(content)
        page.Padding = New Padding(16)
        page.Controls.Add(box)
        tabs.TabPages.Add(page)
    End Sub

    ''' <summary>
    ''' Brings any mix of CR, LF and CRLF to CRLF, which a multiline TextBox needs to break lines.
    ''' CRLF is collapsed first so it is not doubled: "a\rb\r\nc" becomes "a\nb\nc" and then
    ''' "a\r\nb\r\nc". Nothing yields an empty string.
    ''' </summary>
    Private Shared Function NormalizeLineEndings(value As String) As String
        If value Is Nothing Then Return String.Empty

        Return value.
            Replace(vbCrLf, vbLf).
            Replace(vbCr, vbLf).
            Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' Reads the embedded solver source as text from the assembly that contains SimplexSolver. It
    ''' never throws: a missing resource or any read error comes back as an Italian message string,
    ''' which is then shown in the tab as if it were content.
    ''' </summary>
    Private Shared Function GetFullSolverCode() As String
        Try
            Using stream As Stream = GetType(SimplexSolver).Assembly.GetManifestResourceStream("SimplessoDueFasi.CodiceAlgoritmoVB")
                If stream Is Nothing Then
                    Return "Sorgente non disponibile come risorsa incorporata. Verificare SimplessoDueFasi.vbproj."
                End If

                Using reader As New StreamReader(stream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return "Impossibile caricare il sorgente VB.NET: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Extracts the Solve method from the full source by plain ordinal search. The end is the first
    ''' occurrence of the end-marker text after the start, and its length is added so the closing
    ''' line is kept: a start of 100 and an end of 900 give Substring(100, 816).
    ''' </summary>
    Private Shared Function GetSolveCode() As String
        Dim source As String = GetFullSolverCode()
        Dim startMarker As String = "    Public Function Solve(p As LinearProblem) As SolverResult"
        Dim endMarker As String = "    End Function"
        Dim startIndex As Integer = source.IndexOf(startMarker, StringComparison.Ordinal)
        ' A missing marker returns the whole text unchanged, for example when GetFullSolverCode
        ' returned an error message.
        If startIndex < 0 Then Return source

        Dim endIndex As Integer = source.IndexOf(endMarker, startIndex, StringComparison.Ordinal)
        If endIndex < 0 Then Return source

        Dim solveCode As String = source.Substring(startIndex, endIndex + endMarker.Length - startIndex)
        ' A short Italian header is prepended that points the reader to the full-code tab for the
        ' helper methods.
        Return "METODO RISOLVI (Solve) - CODICE ORIGINALE DEL PROGRAMMA" &
               Environment.NewLine &
               "Il metodo riceve un LinearProblem e restituisce un SolverResult." &
               Environment.NewLine &
               "Per i metodi richiamati (Validate, Iterate, Pivot ecc.) vedere la scheda Codice completo." &
               Environment.NewLine &
               Environment.NewLine &
               solveCode
    End Function

    ''' <summary>
    ''' Lines are joined with Environment.NewLine; AddPage normalizes the endings again before
    ''' display.
    ''' </summary>
    Private Shared Function TheoryText() As String
        Return String.Join(Environment.NewLine, New String() {
"METODO DEL SIMPLESSO A DUE FASI",
"",
"Il simplesso risolve problemi di programmazione lineare con funzione obiettivo e vincoli lineari.",
"Le variabili decisionali sono assunte non negative (x >= 0).",
"",
"PREPARAZIONE",
"1. Se un termine noto è negativo, moltiplicare l'intero vincolo per -1 e invertire il verso della disuguaglianza.",
"2. Convertire i vincoli in equazioni usando variabili di scarto (+), eccedenza (-) e artificiali dove necessarie.",
"3. Individuare una base iniziale, eventualmente mediante le variabili artificiali.",
"",
"FASE 1 - AMMISSIBILITÀ",
"Minimizzare W, somma delle variabili artificiali, per trovare una base ammissibile del problema originale.",
"Se il minimo di W è positivo oltre la tolleranza numerica, il problema è inammissibile.",
"Se W = 0, eliminare le artificiali dalla base (o riconoscere eventuali vincoli ridondanti).",
"",
"FASE 2 - OTTIMIZZAZIONE",
"Ripristinare la funzione obiettivo originale e applicare i pivot fino a soddisfare il criterio di ottimalità.",
"Se esiste una direzione migliorativa senza variabile uscente, il problema è illimitato.",
"",
"Il criterio di scelta della variabile entrante dipende dalla convenzione dei costi ridotti usata nel tableau.",
"Il test del rapporto minimo considera solo coefficienti strettamente positivi nella colonna entrante.",
"",
"USO DIDATTICO",
"Confronta il tableau iniziale, i pivot e il tableau finale con i passaggi prodotti dal risolutore.",
"Autore: Ing. Mario Rossi  |  www.mariorossi.example"
})
    End Function

    ''' <summary>
    ''' Pseudocode uses nested indentation. It is shown in Consolas without wrapping, so the block
    ''' levels stay aligned.
    ''' </summary>
    Private Shared Function PseudocodeText() As String
        Return String.Join(Environment.NewLine, New String() {
"ALGORITMO SIMPLESSO_A_DUE_FASI",
"INIZIO",
"  LEGGI funzione_obiettivo, vincoli, termini_noti",
"  LEGGI tipo_ottimizzazione",
"  ASSUMI variabili_decisionali >= 0",
"",
"  PER OGNI vincolo",
"    SE termine_noto < 0 ALLORA",
"      MOLTIPLICA il vincolo per -1",
"      INVERTI il verso della disuguaglianza",
"    FINE SE",
"    CONVERTI il vincolo in equazione",
"    AGGIUNGI variabili di scarto/eccedenza",
"    AGGIUNGI variabili artificiali se necessarie",
"  FINE PER",
"",
"  COSTRUISCI una base iniziale",
"  SE esistono variabili artificiali ALLORA",
"    DEFINISCI W = somma delle variabili artificiali",
"    CANONICIZZA la riga obiettivo della FASE 1",
"    RIPETI",
"      SE non esistono costi ridotti migliorativi ESCI",
"      SCEGLI la variabile entrante",
"      ESEGUI test del rapporto minimo (solo coefficienti > 0)",
"      SE nessuna variabile può uscire ALLORA",
"        SEGNALA anomalia nella fase 1",
"        TERMINA",
"      FINE SE",
"      ESEGUI pivot e aggiorna il tableau",
"    FINCHÉ la FASE 1 è ottima",
"",
"    SE W > tolleranza ALLORA",
"      SCRIVI 'Problema inammissibile'",
"      TERMINA",
"    FINE SE",
"    ELIMINA le artificiali dalla base, se possibile",
"    RIMUOVI eventuali vincoli ridondanti",
"    RIMUOVI le colonne artificiali",
"  FINE SE",
"",
"  RIPRISTINA la funzione obiettivo originale",
"  CANONICIZZA la riga obiettivo rispetto alla base",
"  RIPETI",
"    SE tutti i costi ridotti soddisfano l'ottimalità ESCI",
"    SCEGLI la variabile entrante",
"    ESEGUI test del rapporto minimo",
"    SE nessuna variabile può uscire ALLORA",
"      SCRIVI 'Problema illimitato'",
"      TERMINA",
"    FINE SE",
"    ESEGUI pivot e aggiorna il tableau",
"  FINCHÉ la FASE 2 è ottima",
"",
"  RICOSTRUISCI le variabili decisionali",
"  CALCOLA il valore della funzione obiettivo",
"  VISUALIZZA soluzione e tableau finale",
"FINE"
})
    End Function

    ''' <summary>
    ''' Explains how to read the pivot steps and the special cases (infeasible, unbounded,
    ''' degenerate, multiple optima, redundant rows).
    ''' </summary>
    Private Shared Function StepsText() As String
        Return String.Join(Environment.NewLine, New String() {
"COME LEGGERE I PASSAGGI DEL SIMPLESSO",
"",
"1. Variabile entrante: variabile non di base scelta per migliorare l'obiettivo.",
"2. Variabile uscente: individuata dal rapporto minimo b(i)/a(i,j), con a(i,j) > 0.",
"3. Pivot: normalizzare la riga pivot e annullare gli altri coefficienti della colonna pivot.",
"4. Ripetere fino al criterio di ottimalità.",
"",
"CASI PARTICOLARI",
"",
"Inammissibilità: il minimo della funzione ausiliaria W nella Fase 1 resta positivo.",
"Illimitatezza: nella Fase 2 esiste una variabile entrante, ma nessuna riga ammette un rapporto positivo.",
"Degenerazione: il rapporto minimo può essere zero; possono verificarsi pivot senza miglioramento.",
"Ottimi multipli: al termine può esistere una variabile non di base con costo ridotto nullo.",
"Vincoli ridondanti: una variabile artificiale può restare di base a valore zero e richiedere la rimozione della riga.",
"",
"NOTA",
"Il metalinguaggio descrive il metodo generale. La gestione numerica, i criteri anti-ciclo e la convenzione dei segni dipendono dall'implementazione concreta.",
"",
"© 2026 Ing. Mario Rossi"
})
    End Function

    ''' <summary>
    ''' The chart control has a fixed size, larger than the tab in most windows, so the AutoScroll
    ''' panel provides scrollbars instead of scaling the drawing.
    ''' </summary>
    Private Shared Sub AddFlowchartPage(tabs As TabControl)
        Dim page As New TabPage("Flowchart") With {.BackColor = Color.White, .Padding = New Padding(8)}
        Dim viewport As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White}
        viewport.Controls.Add(New SimplexFlowchart() With {.Location = New Point(0, 0)})
        page.Controls.Add(viewport)
        tabs.TabPages.Add(page)
    End Sub

    ''' <summary>
    ''' Paints a fixed-layout flowchart. All coordinates are hard-coded for the 1020x1420 control
    ''' size, so moving a node means adjusting its arrows and labels by hand.
    ''' </summary>
    Private NotInheritable Class SimplexFlowchart
        Inherits Control

        Public Sub New()
            Size = New Size(1020, 1420)
            ' Double buffering avoids flicker while the panel scrolls and repaints.
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Fonts, pens and brushes are created and disposed on every paint, so none are held
            ' between repaints.
            Using titleFont As New Font("Segoe UI", 17, FontStyle.Bold)
                Using nodeFont As New Font("Segoe UI", 10, FontStyle.Bold)
                    Using small As New Font("Segoe UI", 9)
                        Using arrowPen As New Pen(Color.FromArgb(49, 81, 111), 2)
                            Using titleBrush As New SolidBrush(Navy)
                                g.DrawString("FLOWCHART - SIMPLESSO A DUE FASI", titleFont, titleBrush, 220, 12)
                            End Using

                            ' x is the shared horizontal centre of the main column. DrawNode takes
                            ' centre coordinates, so a node at y 160 with height 62 spans 129 to
                            ' 191.
                            Dim x As Integer = 425
                            DrawNode(g, "INIZIO", x, 75, 280, 48, True, nodeFont)
                            DrawNode(g, "Leggi obiettivo, vincoli e segni", x, 160, 340, 62, False, nodeFont)
                            DrawArrow(g, x, 123, x, 160, arrowPen)
                            DrawNode(g, "Normalizza i termini noti e costruisci\nle variabili di scarto/eccedenza/artificiali", x, 255, 390, 75, False, nodeFont)
                            DrawArrow(g, x, 222, x, 255, arrowPen)
                            DrawNode(g, "Servono variabili artificiali?", x, 390, 360, 90, False, nodeFont, True)
                            DrawArrow(g, x, 330, x, 345, arrowPen)
                            DrawNode(g, "FASE 1: minimizza W = somma artificiali\nPivot fino all'ottimo della fase 1", x, 540, 390, 80, False, nodeFont)
                            DrawArrow(g, x, 435, x, 540, arrowPen)
                            g.DrawString("SÌ", small, Brushes.DarkGreen, x + 8, 490)
                            DrawNode(g, "W = 0 (entro tolleranza)?", x, 700, 340, 90, False, nodeFont, True)
                            DrawArrow(g, x, 620, x, 655, arrowPen)
                            ' The failure flag makes this terminal node red instead of navy; it
                            ' sits to the right of the W = 0 diamond at the same height.
                            DrawNode(g, "INAMMISSIBILE: FINE", 820, 700, 310, 62, True, nodeFont, False, True)
                            DrawArrow(g, 605, 700, 665, 700, arrowPen)
                            g.DrawString("NO", small, Brushes.Firebrick, 618, 677)
                            DrawNode(g, "Rimuovi artificiali dalla base e\nvincoli ridondanti, se necessari", x, 850, 380, 76, False, nodeFont)
                            DrawArrow(g, x, 745, x, 850, arrowPen)
                            g.DrawString("SÌ", small, Brushes.DarkGreen, x + 8, 802)
                            Using loopPen As New Pen(Color.FromArgb(65, 120, 160), 2)
                                ' Path from the right vertex of the "artificial variables?"
                                ' diamond (425 + 360/2 = 605) down the right side, rejoining the
                                ' main column at y 970 to show Phase 1 being skipped.
                                g.DrawLine(loopPen, 605, 390, 675, 390)
                                g.DrawLine(loopPen, 675, 390, 675, 970)
                                g.DrawLine(loopPen, 675, 970, x, 970)
                                DrawArrow(g, x, 970, x, 1010, loopPen)
                            End Using
                            g.DrawString("NO: salta la fase 1", small, Brushes.SteelBlue, 685, 399)
                            DrawNode(g, "FASE 2: ripristina obiettivo originale\ne aggiorna i costi ridotti", x, 1050, 390, 76, False, nodeFont)
                            DrawArrow(g, x, 926, x, 1010, arrowPen)
                            DrawNode(g, "Esistono costi ridotti migliorativi?", x, 1180, 380, 90, False, nodeFont, True)
                            DrawArrow(g, x, 1126, x, 1135, arrowPen)
                            ' The NO branch of the reduced-cost diamond leads right to the optimum
                            ' terminal.
                            DrawNode(g, "Soluzione ottima: visualizza risultati", 820, 1180, 330, 70, True, nodeFont)
                            DrawArrow(g, 615, 1180, 655, 1180, arrowPen)
                            g.DrawString("NO", small, Brushes.DarkGreen, 626, 1158)
                            DrawNode(g, "Pivot: scegli entrante e uscente;\nse nessuna uscente: illimitato", x, 1330, 390, 70, False, nodeFont)
                            DrawArrow(g, x, 1225, x, 1330, arrowPen)
                            g.DrawString("SÌ", small, Brushes.DarkGreen, x + 8, 1274)
                            Using loopPen As New Pen(Color.FromArgb(65, 120, 160), 2)
                                ' Left-hand loop from the pivot box back up to the reduced-cost
                                ' decision at y 1180, drawing the Phase 2 iteration.
                                g.DrawLine(loopPen, 230, 1365, 165, 1365)
                                g.DrawLine(loopPen, 165, 1365, 165, 1180)
                                DrawArrow(g, 165, 1180, 235, 1180, loopPen)
                            End Using
                            g.DrawString("Ripeti (se pivot possibile)", small, Brushes.SteelBlue, 20, 1280)
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws a node centred at (x, y). Fill priority is failure red, then terminal navy, then
        ''' decision ochre, otherwise blue. Decision nodes become a diamond through the midpoints of
        ''' the bounding box edges.
        ''' </summary>
        Private Shared Sub DrawNode(g As Graphics, label As String, x As Integer, y As Integer, w As Integer, h As Integer, terminal As Boolean, nodeFont As Font, Optional decision As Boolean = False, Optional failure As Boolean = False)
            Dim box As New Rectangle(x - w \ 2, y - h \ 2, w, h)
            Dim fill As Color = If(failure, Color.FromArgb(135, 51, 55), If(terminal, Navy, If(decision, Color.FromArgb(145, 107, 35), Color.FromArgb(36, 83, 125))))
            Using fillBrush As New SolidBrush(fill), borderPen As New Pen(Color.FromArgb(224, 185, 98), 2)
                If decision Then
                    Dim points() As Point = {New Point(x, box.Top), New Point(box.Right, y), New Point(x, box.Bottom), New Point(box.Left, y)}
                    g.FillPolygon(fillBrush, points)
                    g.DrawPolygon(borderPen, points)
                Else
                    g.FillRectangle(fillBrush, box)
                    g.DrawRectangle(borderPen, box)
                End If
            End Using
            ' VB string literals have no escape sequences, so labels carry a literal backslash-n
            ' that is turned into a real line break here.
            Dim nodeText As String = label.Replace("\n", Environment.NewLine)
            Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(nodeText, nodeFont, Brushes.White, box, sf)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a line with a filled triangular head at (x2, y2). The head's two back corners lie
        ''' 10 pixels behind the tip, 0.48 radians either side of the line direction. For a downward
        ''' arrow ending at (425,160) the angle is pi/2, and the corners land near (420.4,151.1) and
        ''' (429.6,151.1).
        ''' </summary>
        Private Shared Sub DrawArrow(g As Graphics, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, linePen As Pen)
            g.DrawLine(linePen, x1, y1, x2, y2)
            Dim angle As Double = Math.Atan2(y2 - y1, x2 - x1)
            Dim p1 As New PointF(x2 - 10 * Math.Cos(angle - 0.48), y2 - 10 * Math.Sin(angle - 0.48))
            Dim p2 As New PointF(x2 - 10 * Math.Cos(angle + 0.48), y2 - 10 * Math.Sin(angle + 0.48))
            ' The head uses the pen colour so it matches its line, including the lighter loop
            ' pens.
            Using headBrush As New SolidBrush(linePen.Color)
                g.FillPolygon(headBrush, {New PointF(x2, y2), p1, p2})
            End Using
        End Sub
    End Class

End Class
