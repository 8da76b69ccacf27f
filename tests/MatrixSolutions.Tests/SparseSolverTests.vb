Imports MatrixSolutions
Imports Xunit

Public Class SparseSolverTests

    <Fact>
    Public Sub SolvesSmallSparseSystemAndReportsConvergence()
        ' A symmetric matrix with a dominant diagonal, and b built as A times the expected
        ' solution so that the exact answer is known: b = (4·1 + 1·2, 1·1 + 3·2 + 1·3, 1·2 + 2·3)
        ' = (6, 11, 8).
        Dim A(,) As Double = {{4, 1, 0}, {1, 3, 1}, {0, 1, 2}}
        Dim expected() As Double = {1.0, 2.0, 3.0}
        Dim b(2) As Double
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2
                b(i) += A(i, j) * expected(j)
            Next
        Next
        Dim solver As New SparseSolver()
        solver.CreateSparseMatrix(3, A)
        ' The solve starts from the zero vector, with tolerance 1e-9 and at most 50 iterations.
        Dim solution As SparseSolverSolution = solver.SolveMatrix(b, 0.000000001, New Double(2) {}, 50)
        Assert.Equal(SparseSolverSolution.enumConvergenceResult.ConvergedWithSolution, solution.ConvergenceResult)
        For i As Integer = 0 To 2
            ' A precision of 6 compares both values after rounding them to six decimal places.
            Assert.Equal(expected(i), solution.X(i), 6)
        Next
        Assert.StartsWith("Solution converged", solution.ConvergenceResultMessage)
    End Sub

    <Fact>
    Public Sub ZeroRightHandSideReturnsStartWithoutIterating()
        Dim solver As New SparseSolver()
        solver.CreateSparseMatrix(2, New Double(,) {{2, 1}, {1, 2}})
        ' With b all zero, the start vector is already the answer, so the solver must report -1
        ' iterations and a residual of 0.
        Dim solution As SparseSolverSolution = solver.SolveMatrix(New Double() {0, 0}, 0.000001, New Double() {0, 0})
        Assert.Equal(-1, solution.Iterations)
        Assert.Equal(0.0, solution.Residual)
    End Sub

    <Fact>
    Public Sub TooFewIterationsReportsNotConverged()
        Dim n As Integer = 6
        ' A 6x6 tridiagonal matrix with 2 on the diagonal and -1 on each side of it.
        Dim A(n - 1, n - 1) As Double
        For i As Integer = 0 To n - 1
            A(i, i) = 2
            If i > 0 Then A(i, i - 1) = -1
            If i < n - 1 Then A(i, i + 1) = -1
        Next
        Dim solver As New SparseSolver()
        solver.CreateSparseMatrix(n, A)
        Dim b() As Double = {1, 0, 0, 0, 0, 1}
        ' A tolerance of 1e-12 allows only one iteration, which cannot reach it on this matrix, so
        ' the result must be NotConverged.
        Dim solution As SparseSolverSolution = solver.SolveMatrix(b, 0.000000000001, New Double(n - 1) {}, 1)
        Assert.Equal(SparseSolverSolution.enumConvergenceResult.NotConverged, solution.ConvergenceResult)
        Assert.Contains("not to the specified tolerance", solution.ConvergenceResultMessage)
    End Sub
End Class
