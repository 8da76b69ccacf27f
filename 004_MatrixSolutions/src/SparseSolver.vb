Option Explicit On
Imports System.Math

''' <summary>
''' Holds one matrix in row-indexed sparse form: the diagonal first, then only the non-zero
''' off-diagonal entries. Set it with CreateSparseMatrix or SetSparseMatrix before calling
''' SolveMatrix.
''' </summary>
Public Class SparseSolver

#Region " Member Variables "
    Private _n_1 As Integer
    ''' <summary>
    ''' Entries 0.._n_1+1 are row start pointers into the off-diagonal block. Row i's entries run
    ''' from _ija(i) to _ija(i+1)-1. From _n_1+2 on, each entry holds the column of the matching _sa
    ''' value.
    ''' </summary>
    Private _ija() As Integer
    ''' <summary>
    ''' Entries 0.._n_1 are the diagonal, including zeros. Entry _n_1+1 is not used. Off-diagonal
    ''' values start at _n_1+2.
    ''' </summary>
    Private _sa() As Double
#End Region

#Region " CreateSparseMatrix - Inits the sparse matrix form of the original matrix (A) "

    ''' <summary>
    ''' A 3x3 matrix with 2 off-diagonal non-zeros gives _n_1=2 and n3=5, so both arrays use indices
    ''' 0..5. Off-diagonal values go in 4 and 5, _ija(0)=4 and _ija(3)=6.
    ''' </summary>
    Sub CreateSparseMatrix(ByVal sizeA As Integer, ByVal A(,) As Double)
        Dim indexOffDiagonal As Integer
        Dim indexRegular As Integer
        Dim nNonZeroDiagonal As Integer
        Dim nNonZeroTotal As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        Dim i, j As Integer

        'last size of matrix
        _n_1 = sizeA - 1

        'determine how many non-zero elements are in the matrix
        nNonZeroDiagonal = 0
        nNonZeroTotal = 0
        For n1 = 0 To _n_1
            For n2 = 0 To _n_1
                If A(n1, n2) <> 0 Then
                    If n1 = n2 Then
                        'count the number of non-zero diagonals
                        nNonZeroDiagonal += 1
                    Else
                        'count the total number of non-zero non-diagonal elements
                        nNonZeroTotal += 1
                    End If
                End If
            Next n2
        Next n1

        'this is the length rule for the 2 arrays
        n3 = nNonZeroTotal + _n_1 + 1

        'redimension arrays based on this length
        ReDim _ija(n3)
        ReDim _sa(n3)

        'set the diagonals
        For j = 0 To _n_1
            _sa(j) = A(j, j)
        Next j

        'set the first pointer - now this is it's first use
        _ija(0) = _n_1 + 2
        ' Starts one below the first off-diagonal slot because it is incremented before each
        ' store.
        indexOffDiagonal = _n_1 + 1

        'run through the matrix
        For i = 0 To _n_1
            For j = 0 To _n_1
                'are we on a non-zero
                If ((A(i, j) <> 0) AndAlso (i <> j)) Then
                    'increment to next index
                    indexOffDiagonal += 1
                    'set the values
                    _sa(indexOffDiagonal) = A(i, j)
                    _ija(indexOffDiagonal) = j
                End If
            Next j
            'set the first index of the next row
            _ija(i + 1) = indexOffDiagonal + 1
        Next i
    End Sub

#End Region

#Region " SetSparseMatrix - Sets the sparse matrix so we don't have to create one "

    ''' <summary>
    ''' The arrays are kept by reference, so later changes the caller makes to them change the
    ''' matrix. They must follow the layout above, with ija(0)=sizeA+1.
    ''' </summary>
    Public Sub SetSparseMatrix(ByVal sizeA As Integer, _
                                ByVal ija() As Integer, _
                                ByVal sa() As Double)
        'last size of matrix
        _n_1 = sizeA - 1
        'set the arrays
        _ija = ija
        _sa = sa
    End Sub

#End Region

#Region " ComputeNorm - calculates the magnitude of the vector x "

    Private Function ComputeNorm(ByVal x() As Double) As Double
        Dim sum As Double
        Dim idx As Integer
        sum = 0.0
        For idx = 0 To _n_1
            sum += x(idx) ^ 2
        Next idx
        Return Sqrt(sum)
    End Function

#End Region

#Region " ASolve - solves the system Ax=b for problems in sparse format "

    Private Sub ASolve(ByVal b() As Double, ByVal x() As Double)
        Dim i As Integer
        'divide by the diagonal
        For i = 0 To _n_1
            ' Divides by the diagonal only. A zero diagonal gives Infinity or NaN, not an
            ' exception, and a NaN error later returns Crashed.
            x(i) = b(i) / _sa(i)
        Next i
    End Sub

#End Region

#Region " ATimesX - linked list multiplication routine to solve the system Ax=b for problems in sparse format "

    ''' <summary>
    ''' x and b must be separate arrays, because b(i) is written while other x entries are still
    ''' being read.
    ''' </summary>
    Private Sub ATimesX(ByVal x() As Double, ByVal b() As Double)
        Dim i As Integer
        Dim k As Integer
        'b = A*x
        For i = 0 To _n_1
            b(i) = _sa(i) * x(i)
            'increment from _ija(i) until but not including the _ija(i+1) entry.
            For k = _ija(i) To _ija(i + 1) - 1
                b(i) = b(i) + _sa(k) * x(_ija(k))
            Next k
        Next i
    End Sub

    Private Sub ATimesTX(ByVal x() As Double, ByVal b() As Double)
        'transpose multiplication
        Dim i, j As Integer
        Dim k As Integer
        ' Every b entry gets its diagonal term first, because the next loop adds each off-diagonal
        ' term into the row named by its column.
        For i = 0 To _n_1
            b(i) = _sa(i) * x(i)
        Next i
        For i = 0 To _n_1
            For k = _ija(i) To _ija(i + 1) - 1
                j = _ija(k)
                b(j) = b(j) + _sa(k) * x(i)
            Next k
        Next i
    End Sub

#End Region

#Region " SolveMatrix - solves the system A*x=b using a sparse matrix form "

    'Solve Bi-conjugate gradient algorithm for a sparse matrix.
    'Could use a preconditioner but I just return the solution vector given by 
    'the array element preconditioner
    Public Function SolveMatrix(ByVal b() As Double, _
                                ByVal tol As Double, _
                                ByVal x() As Double, _
                            Optional ByVal maxIterations As Integer = 0) As SparseSolverSolution
        ' Zero means as many iterations as unknowns.
        If maxIterations = 0 Then
            maxIterations = _n_1 + 1
        End If
        Dim bnorm As Double
        Dim p() As Double = New Double(_n_1) {}
        Dim pp() As Double = New Double(_n_1) {}
        Dim r() As Double = New Double(_n_1) {}
        Dim rr() As Double = New Double(_n_1) {}
        Dim z() As Double = New Double(_n_1) {}
        Dim preconditioner As Double
        Dim zz() As Double = New Double(_n_1) {}
        Dim bk, bknum, bkden, akden, ak As Double
        Dim idx, iteration As Integer

        'calculate residual
        ATimesX(x, r)
        For idx = 0 To _n_1
            r(idx) = b(idx) - r(idx)
            rr(idx) = r(idx)
        Next idx

        'set the preconditioner = 1
        'set a-norm to the magnitude of b
        'check for a zero magnitude of b
        preconditioner = 1.0
        bnorm = ComputeNorm(b)
        If bnorm = 0.0 Then
            ' For a zero b, x is returned unchanged with -1 iterations, since the relative error
            ' below would divide by zero.
            Return New SparseSolverSolution(SparseSolverSolution.enumConvergenceResult.ConvergedWithSolution, _
                                             x, _
                                             -1, _
                                             0.0)
        End If

        'calculate z from r
        ASolve(r, z)

        'iterate
        Dim err As Double = Double.NaN
        For iteration = 1 To maxIterations
            'solution = preconditioner(matrix)*rr using routine asolve
            ASolve(rr, zz)

            'get current value of bknum
            bknum = 0.0
            For idx = 0 To _n_1
                bknum += z(idx) * rr(idx)
            Next idx

            'normalize the solution
            If iteration = 1 Then
                For idx = 0 To _n_1
                    p(idx) = z(idx)
                    pp(idx) = zz(idx)
                Next idx
            Else
                bk = bknum / bkden
                For idx = 0 To _n_1
                    p(idx) = bk * p(idx) + z(idx)
                    pp(idx) = bk * pp(idx) + zz(idx)
                Next idx
            End If
            'save the old value of bknum in bkden
            bkden = bknum

            'create z = A*p using the routine atimes
            ATimesX(p, z)

            'calculate akden = denominator of a
            akden = 0.0
            For idx = 0 To _n_1
                akden += z(idx) * pp(idx)
            Next

            'calculate ak = a
            ak = bknum / akden

            'calculate zz = (transpose A)*pp using the routine atimes
            ATimesTX(pp, zz)

            'calculate new x, new r and new rr
            For idx = 0 To _n_1
                x(idx) += ak * p(idx)
                r(idx) -= ak * z(idx)
                rr(idx) -= ak * zz(idx)
            Next idx

            'solve az = r (calc new z by preconditioner times r
            'where the preconditioner = 1 in this algorithm)
            ASolve(r, z)
            preconditioner = 1.0

            'check for convergence
            err = ComputeNorm(r) / bnorm
            If (err < tol) Then
                Return New SparseSolverSolution(SparseSolverSolution.enumConvergenceResult.ConvergedWithSolution, _
                                                 x, _
                                                 iteration, _
                                                 err)
            ElseIf Double.IsNaN(err) Then
                Return New SparseSolverSolution(SparseSolverSolution.enumConvergenceResult.Crashed, _
                                                 Nothing, _
                                                 iteration, _
                                                 err)
            End If
        Next iteration

        'maximum iterations before convergence
        Return New SparseSolverSolution(SparseSolverSolution.enumConvergenceResult.NotConverged, _
                                         x, _
                                         maxIterations, _
                                         err)
    End Function

#End Region

End Class
