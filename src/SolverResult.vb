''' <summary>
''' Returns solver status, variable values, objective value and step log to the form.
''' </summary>
Public Class SolverResult
    Public Property Status() As String
    Public Property Values() As Double()
    Public Property Objective() As Double
    Public Property Log() As String
End Class
