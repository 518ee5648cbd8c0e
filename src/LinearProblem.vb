''' <summary>
''' Carries objective coefficients, constraint matrix, right-hand sides, sign strings and direction
''' to the solver.
''' </summary>
Public Class LinearProblem
    Public Property C() As Double()
    Public Property A() As Double(,)
    Public Property B() As Double()
    Public Property Signs() As String()
    Public Property Maximize() As Boolean
End Class
