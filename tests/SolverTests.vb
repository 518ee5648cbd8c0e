Imports SimplessoDueFasi

''' <summary>
''' Calls SimplexSolver directly; status strings are Italian and every failure comes back with an
''' empty Values array.
''' </summary>
Public Class SolverTests

    ''' <summary>
    ''' Row i of a goes with b(i) and signs(i).
    ''' </summary>
    Private Shared Function Solve(c As Double(), a As Double(,), b As Double(), signs As String(), maximize As Boolean) As SolverResult
        Return (New SimplexSolver()).Solve(New LinearProblem With {.C = c, .A = a, .B = b, .Signs = signs, .Maximize = maximize})
    End Function

    <Fact>
    Public Sub MinimisationWithGreaterEqualAndEqualRowsRunsPhaseOne()
        ' min 2x1 + 3x2, x1 + x2 >= 4, x1 - x2 = 0
        Dim r = Solve({2, 3}, {{1, 1}, {1, -1}}, {4, 0}, {">=", "="}, False)
        Assert.Equal("Ottimo", r.Status)
        ' x1 = x2 together with x1 + x2 >= 4 gives the point (2, 2) as cheapest, so Z = 2·2 + 3·2
        ' = 10.
        Assert.Equal(10, r.Objective, 6)
        Assert.Equal({2.0R, 2.0R}, r.Values)
        ' The ">=" and "=" rows need artificial variables, so the log records pivots in phase I.
        Assert.Contains("FASE I: entra", r.Log)
    End Sub

    <Fact>
    Public Sub NegativeRightHandSideIsNormalised()
        ' min x1 + 2x2, -x1 - x2 <= -2, that is x1 + x2 >= 2
        Dim r = Solve({1, 2}, {{-1, -1}}, {-2}, {"<="}, False)
        Assert.Equal("Ottimo", r.Status)
        ' Among points with x1 + x2 >= 2, putting everything on x1, which costs 1, is cheapest:
        ' (2, 0) with Z = 2.
        Assert.Equal({2.0R, 0.0R}, r.Values)
        Assert.Equal(2, r.Objective, 6)
    End Sub

    <Fact>
    Public Sub InfeasibleAndUnboundedProblemsFail()
        ' x1 <= 1 and x1 >= 2 cannot both hold.
        Dim infeasible = Solve({1}, {{1}, {1}}, {1, 2}, {"<=", ">="}, True)
        Assert.StartsWith("Problema inammissibile", infeasible.Status)
        Assert.Empty(infeasible.Values)

        ' x2 can grow without limit, which lets x1 grow too while x1 - x2 <= 1 still holds.
        Dim unbounded = Solve({1, 0}, {{1, -1}}, {1}, {"<="}, True)
        Assert.StartsWith("Problema illimitato", unbounded.Status)
        Assert.Empty(unbounded.Values)
    End Sub

    <Fact>
    Public Sub RedundantEqualityRowIsDropped()
        ' The second row is twice the first: its artificial stays basic at zero after phase I.
        Dim r = Solve({1, 0}, {{1, 1}, {2, 2}}, {2, 4}, {"=", "="}, True)
        Assert.Equal("Ottimo", r.Status)
        Assert.Equal({2.0R, 0.0R}, r.Values)
    End Sub

    <Fact>
    Public Sub InvalidInputComesBackAsFailure()
        ' "<" is not an accepted sign; the error is returned as a status and not thrown.
        Dim r = Solve({1}, {{1}}, {1}, {"<"}, True)
        Assert.Equal("Errore: Segno di vincolo non valido", r.Status)
        Assert.Empty(r.Values)
    End Sub
End Class
