' Holds the outcome of one solve from SparseSolver.SolveMatrix: a status from the nested enum, the
' solution vector, the iteration count and the relative residual, all set once by the constructor
' and exposed read-only. ConvergenceResultMessage turns the status and count into a readable
' sentence.
Option Explicit On

Public Class SparseSolverSolution

#Region " Member Variables "
    Private _ConvergenceResult As enumConvergenceResult
    Private _X() As Double
    Private _Iterations As Integer
    Private _Residual As Double
#End Region

#Region " Enumerations "
    Public Enum enumConvergenceResult
        ConvergedWithSolution
        NotConverged
        Crashed
    End Enum
#End Region

#Region " New "
    ''' <summary>
    ''' X keeps the array reference it is given, so it is the same array the solver updated; a
    ''' Crashed result carries Nothing here.
    ''' </summary>
    Public Sub New(ByVal ConvergenceResult As enumConvergenceResult, _
                    ByVal X() As Double, _
                    ByVal Iterations As Integer, _
                    ByVal Residual As Double)
        _ConvergenceResult = ConvergenceResult
        _X = X
        _Iterations = Iterations
        _Residual = Residual
    End Sub
#End Region

#Region " Read Only Properties "
    Public ReadOnly Property ConvergenceResult() As enumConvergenceResult
        Get
            Return _ConvergenceResult
        End Get
    End Property

    Public ReadOnly Property ConvergenceResultMessage() As String
        Get
            If _ConvergenceResult = enumConvergenceResult.ConvergedWithSolution Then
                ' When b has zero norm the solver passes -1 iterations, so this reads "iteration:
                ' -1".
                Return "Solution converged on iteration: " & Iterations.ToString
            ElseIf _ConvergenceResult = enumConvergenceResult.NotConverged Then
                Return "Solution solved but not to the specified tolerance with " & Iterations.ToString & " iterations"
            ElseIf _ConvergenceResult = enumConvergenceResult.Crashed Then
                Return "Solution crashed on iteration: " & Iterations.ToString
            Else
                ' Reached only if a value outside the three enum members is cast in.
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property X() As Double()
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Iterations() As Integer
        Get
            Return _Iterations
        End Get
    End Property

    ''' <summary>
    ''' Holds norm(r) divided by norm(b) from the last iteration, or 0.0 when b was all zeros.
    ''' </summary>
    Public ReadOnly Property Residual() As Double
        Get
            Return _Residual
        End Get
    End Property
#End Region

End Class
