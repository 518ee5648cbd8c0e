''' <summary>
''' Windows Forms window that collects a linear program from two grids, passes it to SimplexSolver,
''' and shows the status, the objective value and the solver's log. The constructor builds a six-row
''' layout and wires the buttons and grid events. It then calls BuildGrids and LoadExample, so the
''' window opens with a filled example. BuildGrids resets both grids to the sizes in the spin boxes,
''' and UpdateFunctionPreview rewrites the objective text from the grid's only row. SolveClick reads
''' every cell through Number, builds a LinearProblem and displays the returned SolverResult.
''' </summary>
Public Class MainForm

    Public Sub New()
        Text = "Metodo del simplesso a due fasi - VB.NET"
        Width = 1350
        Height = 900
        MinimumSize = New Size(850, 650)
        WindowState = FormWindowState.Maximized
        StartPosition = FormStartPosition.CenterScreen
        Font = New Font("Segoe UI", 10)

        ' Index 0 must stay "Massimizza", because UpdateFunctionPreview and SolveClick both treat
        ' SelectedIndex 0 as maximize and any other index as minimize.
        cmbDirection.Items.AddRange(New Object() {"Massimizza", "Minimizza"})
        cmbDirection.SelectedIndex = 0

        Dim main As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(12)
        }
        ' The rows are top bar 55 px, objective panel 165 px, constraint grid 38 %, buttons 50 px,
        ' result label 38 px and log 62 %; the two percent rows share the height left after the
        ' fixed rows.
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 165))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 38))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 62))
        Controls.Add(main)

        Dim topBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True
        }
        topBar.Controls.Add(New Label With {.Text = "Variabili:", .AutoSize = True, .Margin = New Padding(5, 12, 5, 0)})
        topBar.Controls.Add(numVars)
        topBar.Controls.Add(New Label With {.Text = "Vincoli:", .AutoSize = True, .Margin = New Padding(20, 12, 5, 0)})
        topBar.Controls.Add(numConstraints)
        topBar.Controls.Add(New Label With {.Text = "Obiettivo:", .AutoSize = True, .Margin = New Padding(20, 12, 5, 0)})
        topBar.Controls.Add(cmbDirection)

        Dim btnBuild As New Button With {.Text = "Crea tabella", .AutoSize = True, .Margin = New Padding(18, 2, 0, 0)}
        AddHandler btnBuild.Click, Sub() BuildGrids()
        topBar.Controls.Add(btnBuild)
        main.Controls.Add(topBar, 0, 0)

        Dim objectivePanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        objectivePanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        objectivePanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 82))
        objectivePanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        objectivePanel.Controls.Add(New Label With {.Text = "Funzione obiettivo: modifica i coefficienti qui sotto", .Dock = DockStyle.Fill}, 0, 0)
        gridObjective.Dock = DockStyle.Fill
        gridObjective.RowTemplate.Height = 36
        objectivePanel.Controls.Add(gridObjective, 0, 1)
        objectivePanel.Controls.Add(lblFunction, 0, 2)
        main.Controls.Add(objectivePanel, 0, 1)

        Dim constraintPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        constraintPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        constraintPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        constraintPanel.Controls.Add(New Label With {.Text = "Vincoli: coefficienti, segno e termine noto (tutte le variabili x >= 0)", .Dock = DockStyle.Fill}, 0, 0)
        gridConstraints.Dock = DockStyle.Fill
        gridConstraints.RowTemplate.Height = 30
        constraintPanel.Controls.Add(gridConstraints, 0, 1)
        main.Controls.Add(constraintPanel, 0, 2)

        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        Dim btnSolve As New Button With {.Text = "RISOLVI", .Width = 130, .Height = 36}
        AddHandler btnSolve.Click, AddressOf SolveClick
        buttons.Controls.Add(btnSolve)
        Dim btnExample As New Button With {.Text = "Carica esempio", .Width = 150, .Height = 36}
        AddHandler btnExample.Click, Sub() LoadExample()
        buttons.Controls.Add(btnExample)
        Dim btnCopy As New Button With {.Text = "Copia passaggi", .Width = 150, .Height = 36}
        AddHandler btnCopy.Click, Sub()
                                      ' Clipboard.SetText rejects an empty string, so the copy
                                      ' runs only when the log holds text.
                                      If output.TextLength > 0 Then
                                          Clipboard.SetText(output.Text)
                                      End If
                                  End Sub
        buttons.Controls.Add(btnCopy)
        Dim btnInfo As New Button With {.Text = "Informazioni su", .Width = 160, .Height = 36}
        AddHandler btnInfo.Click, Sub()
                                      MessageBox.Show("SIMPLEX OPTIMIZER 1.0" & Environment.NewLine &
                                                      "Metodo del simplesso a due fasi" & Environment.NewLine & Environment.NewLine &
                                                      "Progettato e sviluppato da Ing. Mario Rossi" & Environment.NewLine &
                                                      "© 2026 Mario Rossi" & Environment.NewLine &
                                                      "www.mariorossi.example",
                                                      "Informazioni su", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                  End Sub
        buttons.Controls.Add(btnInfo)
        Dim btnAlgorithmGuide As New Button With {.Text = "Algoritmo in metalinguaggio", .Width = 230, .Height = 36}
        AddHandler btnAlgorithmGuide.Click, Sub()
                                              ' A dialog shown with ShowDialog is not disposed
                                              ' when it closes, so Using releases it after it
                                              ' returns.
                                              Using guide As New AlgorithmGuideForm()
                                                  guide.ShowDialog(Me)
                                              End Using
                                          End Sub
        buttons.Controls.Add(btnAlgorithmGuide)
        main.Controls.Add(buttons, 0, 3)

        main.Controls.Add(lblResult, 0, 4)
        output.Dock = DockStyle.Fill
        output.Font = New Font("Consolas", 11)
        main.Controls.Add(output, 0, 5)

        ConfigureGrid(gridObjective)
        ConfigureGrid(gridConstraints)
        ' The preview is rebuilt whenever a committed objective cell changes.
        AddHandler gridObjective.CellValueChanged, Sub() UpdateFunctionPreview()
        ' Committing on every dirty-state change raises CellValueChanged while the user is still
        ' editing, rather than only when the cell loses focus, so the preview follows the typing.
        AddHandler gridObjective.CurrentCellDirtyStateChanged, Sub()
                                                                     If gridObjective.IsCurrentCellDirty Then
                                                                         gridObjective.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                     End If
                                                                 End Sub
        AddHandler cmbDirection.SelectedIndexChanged, Sub() UpdateFunctionPreview()
        ' LoadExample sets the spin boxes to 2 and 3 and rebuilds the grids itself, so the window
        ' opens on the example, not on the all-zero grid.
        BuildGrids()
        LoadExample()
    End Sub

    Private Shared Sub ConfigureGrid(grid As DataGridView)
        ' With row adding and deleting turned off, the row counts stay as BuildGrids made them.
        ' SolveClick relies on this for Rows(0) of the objective grid and for its constraint
        ' count.
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Dock = DockStyle.Fill
        grid.RowHeadersVisible = False
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersHeight = 25
        grid.BackgroundColor = Color.White
        grid.ScrollBars = ScrollBars.Both
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
    End Sub

    ''' <summary>
    ''' Rebuilds both grids from the spin boxes and resets every cell, so anything typed earlier is
    ''' lost.
    ''' </summary>
    Private Sub BuildGrids()
        Dim nv As Integer = CInt(numVars.Value)
        Dim nc As Integer = CInt(numConstraints.Value)
        gridObjective.Columns.Clear()
        gridConstraints.Columns.Clear()

        ' The column layout is shared with SolveClick and LoadExample: indexes 0 to nv-1 hold
        ' coefficients, nv holds the sign and nv+1 the right-hand side. For example, with nv = 2
        ' the sign is cell 2 and the constant is cell 3.
        For i As Integer = 0 To nv - 1
            gridObjective.Columns.Add("c" & i, "x" & (i + 1))
            gridConstraints.Columns.Add("a" & i, "x" & (i + 1))
        Next
        Dim signColumn As New DataGridViewComboBoxColumn With {.Name = "sign", .HeaderText = "Segno"}
        signColumn.Items.AddRange(New Object() {"<=", ">=", "="})
        gridConstraints.Columns.Add(signColumn)
        gridConstraints.Columns.Add("rhs", "Termine noto")

        gridObjective.Rows.Add()
        gridObjective.Rows(0).Height = 36
        gridConstraints.Rows.Add(nc)
        ' Cells start as the text "0" and the sign starts as "<=", so a grid solved without edits
        ' parses cleanly and every sign is one of the three combo items.
        For j As Integer = 0 To nv - 1
            gridObjective.Rows(0).Cells(j).Value = "0"
        Next
        For i As Integer = 0 To nc - 1
            gridConstraints.Rows(i).HeaderCell.Value = "V" & (i + 1)
            For j As Integer = 0 To nv - 1
                gridConstraints.Rows(i).Cells(j).Value = "0"
            Next
            gridConstraints.Rows(i).Cells(nv).Value = "<="
            gridConstraints.Rows(i).Cells(nv + 1).Value = "0"
        Next
        ' The old log and result are cleared so they are not left beside a grid of a different
        ' shape.
        output.Clear()
        lblResult.Text = ""
        UpdateFunctionPreview()
    End Sub

    ''' <summary>
    ''' Builds the preview from the raw cell text, not from parsed numbers, so a value shows exactly
    ''' as typed and a blank shows as 0. A negative value appears after a plus, as in "+ -2·x2".
    ''' </summary>
    Private Sub UpdateFunctionPreview()
        ' Guards against a grid that has no row yet.
        If gridObjective.Rows.Count = 0 Then Return
        Dim coeffs As New List(Of String)
        For j As Integer = 0 To gridObjective.Columns.Count - 1
            Dim value As String = Convert.ToString(gridObjective.Rows(0).Cells(j).Value)
            If String.IsNullOrWhiteSpace(value) Then value = "0"
            coeffs.Add(value & "·x" & (j + 1))
        Next
        ' For coefficients 3 and 5 with index 0 selected, this gives "Massimizza  Z = 3·x1 +
        ' 5·x2".
        lblFunction.Text = If(cmbDirection.SelectedIndex = 0, "Massimizza", "Minimizza") & "  Z = " & String.Join(" + ", coeffs)
    End Sub

    ''' <summary>
    ''' Converts a cell value to Double. A null or blank value becomes 0. NumberStyles.Float allows
    ''' no thousands separators.
    ''' </summary>
    Private Shared Function Number(value As Object) As Double
        Dim s As String = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim v As Double
        ' The current culture is tried first. In an Italian culture "3,5" parses here as 3.5,
        ' while "3.5" fails and falls through.
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, v) Then Return v
        ' The fallback changes commas to dots and parses with the invariant culture. So "3,5"
        ' under an English culture, or "3.5" under an Italian one, both give 3.5.
        If Double.TryParse(s.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return v
        ' The exception reaches the Catch in SolveClick and is shown as a data error.
        Throw New FormatException("Valore numerico non valido: " & s)
    End Function

    Private Sub SolveClick(sender As Object, e As EventArgs)
        Try
            ' EndEdit commits the cell being edited, so its text is read instead of its last
            ' committed value.
            gridObjective.EndEdit()
            gridConstraints.EndEdit()
            UpdateFunctionPreview()
            ' The variable count comes from the spin box, while the constraint count comes from
            ' the grid rows.
            Dim nv As Integer = CInt(numVars.Value)
            ' The rows shown in the grid are solved, even when the spin box changed without a
            ' rebuild.
            Dim nc As Integer = gridConstraints.Rows.Count
            Dim objective(nv - 1) As Double
            Dim a(nc - 1, nv - 1) As Double
            Dim rhs(nc - 1) As Double
            Dim signs(nc - 1) As String

            For j As Integer = 0 To nv - 1
                objective(j) = Number(gridObjective.Rows(0).Cells(j).Value)
            Next
            For i As Integer = 0 To nc - 1
                For j As Integer = 0 To nv - 1
                    a(i, j) = Number(gridConstraints.Rows(i).Cells(j).Value)
                Next
                ' The sign text is passed on unchanged; blank cells are not defaulted here as
                ' numbers are.
                signs(i) = Convert.ToString(gridConstraints.Rows(i).Cells(nv).Value)
                rhs(i) = Number(gridConstraints.Rows(i).Cells(nv + 1).Value)
            Next

            ' Maximize is true only when "Massimizza", index 0, is selected.
            Dim result As SolverResult = (New SimplexSolver()).Solve(New LinearProblem With {
                                                     .C = objective,
                                                     .A = a,
                                                     .B = rhs,
                                                     .Signs = signs,
                                                     .Maximize = cmbDirection.SelectedIndex = 0})
            ' Z is shown only when the result has variable values. The format "0.######" prints at
            ' most six decimals, so 36 shows as "36" and 1/3 as "0.333333", with the current
            ' culture's decimal separator.
            lblResult.Text = "Esito: " & result.Status & If(result.Values.Length > 0, " | Z = " & result.Objective.ToString("0.######"), "")
            output.Text = result.Log
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore dati", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the problem maximize 3x1 + 5x2 subject to x1 &lt;= 4, 2x2 &lt;= 12 and 3x1 + 2x2 &lt;=
    ''' 18. Its optimum is x1 = 2, x2 = 6, Z = 36.
    ''' </summary>
    Private Sub LoadExample()
        numVars.Value = 2
        numConstraints.Value = 3
        ' The spin boxes are set first so that BuildGrids creates exactly the 2 × 3 cells filled
        ' below.
        BuildGrids()
        gridObjective.Rows(0).Cells(0).Value = "3"
        gridObjective.Rows(0).Cells(1).Value = "5"
        Dim data(,) As Double = {{1, 0}, {0, 2}, {3, 2}}
        Dim rhs() As Double = {4, 12, 18}
        For i As Integer = 0 To 2
            For j As Integer = 0 To 1
                ' Values are written with the invariant culture, and Number's fallback parses them
                ' under any culture.
                gridConstraints.Rows(i).Cells(j).Value = data(i, j).ToString(Globalization.CultureInfo.InvariantCulture)
            Next
            gridConstraints.Rows(i).Cells(2).Value = "<="
            gridConstraints.Rows(i).Cells(3).Value = rhs(i).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        ' Setting SelectedIndex to the index it already has raises no change event, so the preview
        ' is refreshed explicitly on the next line.
        cmbDirection.SelectedIndex = 0
        UpdateFunctionPreview()
    End Sub
End Class
