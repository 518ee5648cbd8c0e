Public NotInheritable Class SimplexSolver
    Private Const Eps As Double = 1.0E-08R
    Private Const MaxIterations As Integer = 10000
    Private ReadOnly log As New System.Text.StringBuilder()

    ''' <summary>
    ''' tab has m constraint rows plus the objective row at index m, and cols variable columns plus
    ''' the right-hand side at index cols. basis(i) is the column that is basic in row i, and
    ''' artificial holds the column indexes of the artificial variables.
    ''' </summary>
    Private tab As Double(,), basis As Integer(), varNames As New List(Of String)(), artificial As New HashSet(Of Integer)()
    ''' <summary>
    ''' iterations counts pivots across both phases, so MaxIterations bounds the whole solve rather
    ''' than each phase.
    ''' </summary>
    Private nOriginal, m, cols, iterations As Integer

    Public Function Solve(p As LinearProblem) As SolverResult
        Try
            log.Clear()
            Validate(p)
            nOriginal = p.C.Length
            m = p.B.Length
            iterations = 0
            varNames.Clear()
            artificial.Clear()

            Dim A(m - 1, nOriginal - 1) As Double, b(m - 1) As Double, signs(m - 1) As String

            For i As Integer = 0 To m - 1
                ' Normalizzazione dei termini noti: equivale a moltiplicare il vincolo per -1
                Dim factor As Double = If(p.B(i) < 0, -1.0R, 1.0R)
                b(i) = p.B(i) * factor
                signs(i) = p.Signs(i)
                ' Flipping the row reverses the inequality, so -x1 <= -3 becomes x1 >= 3, while
                ' "=" stays unchanged.
                If factor < 0 Then
                    If signs(i) = "<=" Then
                        signs(i) = ">="
                    ElseIf signs(i) = ">=" Then
                        signs(i) = "<="
                    End If
                End If

                For j As Integer = 0 To nOriginal - 1
                    A(i, j) = p.A(i, j) * factor
                Next
            Next

            For j As Integer = 1 To nOriginal : varNames.Add("x" & j.ToString()) : Next
            Dim slack(m - 1) As Integer, art(m - 1) As Integer
            For i As Integer = 0 To m - 1 : slack(i) = -1 : art(i) = -1 : Next

            ' A "<=" row gets a slack s, a ">=" row gets a surplus e and an artificial a, and an
            ' "=" row gets only an artificial. For example, signs <=, >= give the columns x1..xn,
            ' s1, e2, a2.
            For i As Integer = 0 To m - 1
                If signs(i) <> "=" Then
                    slack(i) = varNames.Count
                    varNames.Add(If(signs(i) = "<=", "s", "e") & (i + 1).ToString())
                End If
                If signs(i) <> "<=" Then
                    art(i) = varNames.Count
                    artificial.Add(art(i))
                    varNames.Add("a" & (i + 1).ToString())
                End If
            Next

            cols = varNames.Count
            tab = New Double(m, cols) {}
            basis = New Integer(m - 1) {}
            For i As Integer = 0 To m - 1
                For j As Integer = 0 To nOriginal - 1 : tab(i, j) = A(i, j) : Next
                If slack(i) >= 0 Then tab(i, slack(i)) = If(signs(i) = "<=", 1.0R, -1.0R)
                If art(i) >= 0 Then tab(i, art(i)) = 1.0R
                ' Each row starts with its artificial or its +1 slack as basic. Both are identity
                ' columns and b is non-negative, so the first basis is feasible.
                basis(i) = If(art(i) >= 0, art(i), slack(i))
                tab(i, cols) = b(i)
            Next

            log.AppendLine("METODO DEL SIMPLESSO A DUE FASI")
            log.AppendLine("Variabili non negative; vincoli <=, >=, =; termini noti negativi normalizzati.")
            Dim p1 As Double() = New Double(cols - 1) {}
            For Each j As Integer In artificial : p1(j) = -1.0R : Next
            BuildObjective(p1)
            Snapshot("FASE I - tableau iniziale (massimizzazione di -somma artificiali)")
            Dim r As String = Iterate("FASE I")
            If r <> "Ottimo" Then Return Failure("Errore numerico nella fase I: " & r)
            If tab(m, cols) < -0.000001R Then Return Failure("Problema inammissibile: nessuna soluzione soddisfa tutti i vincoli.")
            If Not RemoveArtificialBasics() Then Return Failure("Problema inammissibile (variabili artificiali residue).")
            RemoveArtificialColumns()

            Dim p2 As Double() = New Double(cols - 1) {}
            ' Minimisation is handled by maximising -c. Z is recomputed later from the unsigned
            ' p.C, so the reported objective keeps its original sign.
            For i As Integer = 0 To nOriginal - 1 : p2(i) = If(p.Maximize, p.C(i), -p.C(i)) : Next
            BuildObjective(p2)
            Snapshot("FASE II - funzione obiettivo originale")
            r = Iterate("FASE II")
            If r <> "Ottimo" Then Return Failure(If(r = "Illimitato", "Problema illimitato: la funzione obiettivo non ha un ottimo finito.", r))

            Dim x As Double() = New Double(nOriginal - 1) {}
            For i As Integer = 0 To m - 1
                ' Basic slack and surplus columns are skipped, and original variables that are not
                ' basic keep their value of 0.
                If basis(i) < nOriginal Then x(basis(i)) = tab(i, cols)
            Next
            Dim z As Double = 0.0R : For i As Integer = 0 To nOriginal - 1 : z += p.C(i) * x(i) : Next
            log.AppendLine("SOLUZIONE OTTIMA")
            For i As Integer = 0 To nOriginal - 1 : log.AppendLine("x" & (i + 1) & " = " & F(x(i))) : Next
            log.AppendLine("Z = " & F(z))
            Return New SolverResult With {.Status = "Ottimo", .Values = x, .Objective = z, .Log = log.ToString()}
        Catch ex As Exception
            ' Validation errors also land here and are returned as a failure result instead of
            ' propagating.
            Return Failure("Errore: " & ex.Message)
        End Try
    End Function

    Private Sub Validate(p As LinearProblem)
        If p Is Nothing OrElse p.C Is Nothing OrElse p.A Is Nothing OrElse p.B Is Nothing OrElse p.Signs Is Nothing Then Throw New ArgumentException("Dati incompleti")
        If p.C.Length < 1 OrElse p.B.Length < 1 OrElse p.A.GetLength(0) <> p.B.Length OrElse p.A.GetLength(1) <> p.C.Length OrElse p.Signs.Length <> p.B.Length Then Throw New ArgumentException("Dimensioni non coerenti")
        For Each s In p.Signs
            If s <> "<=" AndAlso s <> ">=" AndAlso s <> "=" Then Throw New ArgumentException("Segno di vincolo non valido")
        Next
        For Each v In p.C.Concat(p.B).Concat(p.A.Cast(Of Double)())
            If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Throw New ArgumentException("Coefficienti non finiti")
        Next
    End Sub

    ''' <summary>
    ''' Writes -cost into the objective row and then adds cost(basis(i)) times each constraint row.
    ''' This zeroes the reduced cost of every basic column and leaves the current objective value in
    ''' the right-hand-side cell.
    ''' </summary>
    Private Sub BuildObjective(cost As Double())
        For j As Integer = 0 To cols : tab(m, j) = 0.0R : Next
        For j As Integer = 0 To cols - 1 : tab(m, j) = -cost(j) : Next
        For i As Integer = 0 To m - 1
            Dim factor As Double = cost(basis(i))
            If Math.Abs(factor) > Eps Then
                For j As Integer = 0 To cols : tab(m, j) += factor * tab(i, j) : Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enters the lowest-index column with a reduced cost below -Eps and applies the minimum-ratio
    ''' test. Ties within Eps go to the row whose basic variable has the smaller index. For example,
    ''' right-hand sides 4 and 6 over column entries 2 and 1 give ratios 2 and 6, so row 0 leaves.
    ''' </summary>
    Private Function Iterate(phase As String) As String
        While iterations < MaxIterations
            Dim c As Integer = -1
            For j As Integer = 0 To cols - 1
                If tab(m, j) < -Eps Then c = j : Exit For
            Next
            If c < 0 Then Return "Ottimo"

            Dim row As Integer = -1, ratio As Double = Double.PositiveInfinity
            For i As Integer = 0 To m - 1
                If tab(i, c) > Eps Then
                    Dim r As Double = tab(i, cols) / tab(i, c)
                    If r < ratio - Eps OrElse (Math.Abs(r - ratio) <= Eps AndAlso (row < 0 OrElse basis(i) < basis(row))) Then ratio = r : row = i
                End If
            Next
            ' No positive entry in the entering column means it can grow without bound.
            If row < 0 Then Return "Illimitato"

            log.AppendLine(phase & ": entra " & varNames(c) & ", esce " & varNames(basis(row)) & "; pivot " & F(tab(row, c)))
            Pivot(row, c)
            iterations += 1
            Snapshot("Iterazione " & iterations)
        End While
        Return "Limite di iterazioni raggiunto"
    End Function

    ''' <summary>
    ''' Gauss-Jordan step: the pivot row is divided first, so the elimination below subtracts a
    ''' normalised row from every other row, the objective row included.
    ''' </summary>
    Private Sub Pivot(r As Integer, c As Integer)
        Dim v As Double = tab(r, c)
        For j As Integer = 0 To cols : tab(r, j) /= v : Next
        For i As Integer = 0 To m
            If i <> r Then
                Dim factor As Double = tab(i, c)
                For j As Integer = 0 To cols : tab(i, j) -= factor * tab(r, j) : Next
            End If
        Next
        basis(r) = c
    End Sub

    ''' <summary>
    ''' Handles artificials that are still basic after Phase I. If the row has a non-artificial
    ''' entry, the solver pivots on it; a nonzero right-hand side means infeasible; otherwise the
    ''' row is redundant and is deleted.
    ''' </summary>
    Private Function RemoveArtificialBasics() As Boolean
        Dim i As Integer = 0
        While i < m
            If artificial.Contains(basis(i)) Then
                Dim pivotCol As Integer = -1
                For j As Integer = 0 To cols - 1
                    If Not artificial.Contains(j) AndAlso Math.Abs(tab(i, j)) > Eps Then pivotCol = j : Exit For
                Next
                If pivotCol >= 0 Then
                    ' The pivot entry may be negative here, but the row's right-hand side is near
                    ' zero after Phase I, so the right-hand sides change very little.
                    Pivot(i, pivotCol)
                ElseIf Math.Abs(tab(i, cols)) > 0.000001R Then
                    Return False
                Else
                    ' nt keeps m-1 constraint rows plus the objective row at index m-1, and nb
                    ' holds the matching m-1 basis entries.
                    Dim nt(m - 1, cols) As Double, nb(m - 2) As Integer
                    Dim r As Integer = 0
                    For k As Integer = 0 To m - 1
                        If k <> i Then
                            For j As Integer = 0 To cols : nt(r, j) = tab(k, j) : Next
                            nb(r) = basis(k)
                            r += 1
                        End If
                    Next
                    For j As Integer = 0 To cols : nt(m - 1, j) = tab(m, j) : Next
                    m -= 1
                    tab = nt
                    basis = nb
                    ' i is not advanced because the next row has shifted into position i.
                    Continue While
                End If
            End If
            i += 1
        End While
        Return True
    End Function

    ''' <summary>
    ''' Copies every non-artificial column plus the right-hand side, then maps each basis entry to
    ''' its new position. This must follow RemoveArtificialBasics, otherwise IndexOf returns -1 and
    ''' the throw fires.
    ''' </summary>
    Private Sub RemoveArtificialColumns()
        Dim keep As New List(Of Integer)
        For j As Integer = 0 To cols - 1
            If Not artificial.Contains(j) Then keep.Add(j)
        Next
        Dim rhs As Integer = cols
        Dim nt As Double(,) = New Double(m, keep.Count) {}
        For i As Integer = 0 To m
            For j As Integer = 0 To keep.Count - 1 : nt(i, j) = tab(i, keep(j)) : Next
            nt(i, keep.Count) = tab(i, rhs)
        Next
        For i As Integer = 0 To m - 1
            basis(i) = keep.IndexOf(basis(i))
            If basis(i) < 0 Then Throw New InvalidOperationException("Base artificiale non eliminata")
        Next
        ' Names are rebuilt from the same keep order, so they stay aligned with the new column
        ' indexes.
        varNames = keep.Select(Function(j) varNames(j)).ToList()
        cols = keep.Count
        tab = nt
        artificial.Clear()
    End Sub

    ''' <summary>
    ''' Prints one row per constraint labelled with its basic variable, then the objective row
    ''' labelled Z, with the right-hand side as the last column.
    ''' </summary>
    Private Sub Snapshot(label As String)
        log.AppendLine() : log.AppendLine("--- " & label & " ---")
        log.Append("Base".PadRight(9))
        For Each n In varNames : log.Append(n.PadLeft(12)) : Next
        log.AppendLine("RHS".PadLeft(12))
        For i As Integer = 0 To m
            log.Append((If(i = m, "Z", varNames(basis(i)))).PadRight(9))
            For j As Integer = 0 To cols : log.Append(F(tab(i, j)).PadLeft(12)) : Next
            log.AppendLine()
        Next
        log.AppendLine()
    End Sub

    Private Shared Function F(v As Double) As String
        ' Values within Eps print as 0, which suppresses rounding noise and "-0".
        If Math.Abs(v) < Eps Then v = 0.0R
        Return v.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Failure(message As String) As SolverResult
        log.AppendLine(message)
        ' Status carries the message itself. Values is empty and Objective keeps its default.
        Return New SolverResult With {.Status = message, .Values = Array.Empty(Of Double)(), .Log = log.ToString()}
    End Function
End Class
