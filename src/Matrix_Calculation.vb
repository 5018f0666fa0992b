Imports ILNumerics

Public Module Matrix_Calculation
    Public Structure Matrix
        Public _Matrix As Double(,)
        Public Rows As Long
        Public Columns As Long

        Public Sub New(ByVal matrix(,) As Double, ByVal rows As Long, ByVal columns As Long)
            _Matrix = matrix
            Me.Rows = rows
            Me.Columns = columns
        End Sub
    End Structure

    Public Structure Matrix_complex
        Public _Matrix As ILArray(Of complex)
        Public Rows As Long
        Public Columns As Long

        Public Sub New(ByVal matrix(,) As Double, ByVal rows As Long, ByVal columns As Long)
            _Matrix = (matrix)
            Me.Rows = rows
            Me.Columns = columns
        End Sub
        Public Sub New(ByVal matrix As ILArray(Of complex), ByVal rows As Long, ByVal columns As Long)
            _Matrix = (matrix)
            Me.Rows = rows
            Me.Columns = columns
        End Sub
    End Structure

    Public Enum Matrix_Calculation_Error
        NoError
        ProductError
        InverseError
    End Enum

    ''' <summary>
    ''' Builds a new Columns×Rows array so element (i, j) lands at (j, i). A 2×3 input gives a 3×2
    ''' result, with its (1, 2) value at (2, 1). The input is left unchanged.
    ''' </summary>
    Public Function MatrixTranspose(ByVal MatrixA As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        Dim MatrixTemp(MatrixA.Columns - 1, MatrixA.Rows - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                MatrixTemp(j, i) = MatrixA._Matrix(i, j)
            Next
        Next
        _OutputMatrix = New Matrix(MatrixTemp, MatrixA.Columns, MatrixA.Rows)
        MatrixTranspose = _OutputMatrix
    End Function

    Public Function MatrixTranspose_complex(ByVal MatrixA As Matrix_complex) As Matrix_complex
        Dim _OutputMatrix As New Matrix_complex
        Dim MatrixTemp_complex As ILArray(Of complex)
        ' Starts from a scalar zero. The loop then writes to indices beyond that size, and
        ' ILNumerics grows the array to Columns×Rows.
        MatrixTemp_complex = (New complex(0.0, 0.0))
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                MatrixTemp_complex(j, i) = MatrixA._Matrix(i, j)
            Next
        Next
        _OutputMatrix = New Matrix_complex(MatrixTemp_complex, MatrixA.Columns, MatrixA.Rows)
        MatrixTranspose_complex = _OutputMatrix
    End Function
    Public Function MatrixProduct(ByVal MatrixA As Matrix, ByVal MatrixB As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        ' A's column count must equal B's row count. Otherwise the default Matrix comes back, with
        ' no array and zero size, instead of an exception.
        If Not (MatrixA.Columns = MatrixB.Rows) Then Return _OutputMatrix
        Dim MatrixTemp(MatrixA.Rows - 1, MatrixB.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixB.Columns - 1
                Dim t As Double = 0
                ' Each result cell is the dot product of row i of A with column j of B, so a 2×3
                ' times 3×2 product gives a 2×2 result.
                For k As Long = 0 To MatrixA.Columns - 1
                    t += MatrixA._Matrix(i, k) * MatrixB._Matrix(k, j)
                Next
                MatrixTemp(i, j) = t
            Next
        Next
        _OutputMatrix = New Matrix(MatrixTemp, MatrixA.Rows, MatrixB.Columns)
        MatrixProduct = _OutputMatrix
    End Function
    Public Function MatrixAdd(ByVal MatrixA As Matrix, ByVal MatrixB As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        ' Both operands must have identical Rows and Columns, or the default Matrix is returned.
        If (Not (MatrixA.Rows = MatrixB.Rows)) Or (Not (MatrixA.Columns = MatrixB.Columns)) Then Return _OutputMatrix
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _Matrix(i, j) = MatrixA._Matrix(i, j) + MatrixB._Matrix(i, j)
            Next
        Next
        _OutputMatrix = New Matrix(_Matrix, MatrixA.Rows, MatrixA.Columns)
        MatrixAdd = _OutputMatrix
    End Function
    Public Function MatrixMinus(ByVal MatrixA As Matrix, ByVal MatrixB As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        ' Same size rule as MatrixAdd; the subtraction is B taken from A, element by element.
        If (Not (MatrixA.Rows = MatrixB.Rows)) Or (Not (MatrixA.Columns = MatrixB.Columns)) Then Return _OutputMatrix
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _Matrix(i, j) = MatrixA._Matrix(i, j) - MatrixB._Matrix(i, j)
            Next
        Next
        _OutputMatrix = New Matrix(_Matrix, MatrixA.Rows, MatrixA.Columns)
        MatrixMinus = _OutputMatrix
    End Function
    Public Function MatrixDivide(ByVal MatrixA As Matrix, ByVal A As Double) As Matrix
        Dim _OutputMatrix As New Matrix
        ' A zero divisor returns the default Matrix, and MatrixInverse passes that result on.
        If A = 0 Then Return _OutputMatrix
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _Matrix(i, j) = MatrixA._Matrix(i, j) / A
            Next
        Next
        _OutputMatrix = New Matrix(_Matrix, MatrixA.Rows, MatrixA.Columns)
        MatrixDivide = _OutputMatrix
    End Function

    Public Function MatrixInverse(ByVal MatrixA As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        ' Non-square or singular input yields the default Matrix. A determinant that is tiny but
        ' not exactly zero still passes this check.
        If Not (MatrixA.Columns = MatrixA.Rows) Or (MatrixDeterminant(MatrixA) = 0) Then Return _OutputMatrix
        ' MatrixAdjoint rejects 1×1 input, so the scalar case is handled here as its reciprocal.
        If MatrixA.Rows = 1 Then
            Dim _Single(0, 0) As Double
            _OutputMatrix = New Matrix(_Single, 1, 1)
            _OutputMatrix._Matrix(0, 0) = 1 / MatrixA._Matrix(0, 0)
            Return _OutputMatrix
        End If
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _Matrix(i, j) = MatrixA._Matrix(i, j)
            Next
        Next
        ' Adjoint divided by determinant. The determinant is computed again here. For
        ' [[a,b],[c,d]] the result is [[d,-b],[-c,a]] / (ad-bc).
        _OutputMatrix = MatrixDivide(MatrixAdjoint(MatrixA), (MatrixDeterminant(MatrixA)))

        MatrixInverse = _OutputMatrix
    End Function
    Public Function MatrixDeterminant(ByVal MatrixA As Matrix) As Double
        ' Non-square input also returns 0, so callers cannot tell it apart from a singular matrix
        ' by the result.
        If (Not (MatrixA.Columns = MatrixA.Rows)) Then Return 0
        If MatrixA.Rows = 1 Then Return MatrixA._Matrix(0, 0)
        Dim iAllZero As Boolean = True
        ' Any all-zero row or column forces a zero determinant, which is returned before any
        ' elimination work.
        For i As Long = 0 To MatrixA.Rows - 1 '' for Complexity,Check All Element is Zero
            iAllZero = True
            For j As Long = 0 To MatrixA.Columns - 1
                If Not (MatrixA._Matrix(i, j) = 0) Then iAllZero = False
            Next
            If iAllZero Then Return 0
        Next
        For j As Long = 0 To MatrixA.Columns - 1
            iAllZero = True
            For i As Long = 0 To MatrixA.Rows - 1
                If Not (MatrixA._Matrix(i, j) = 0) Then iAllZero = False
            Next
            If iAllZero Then Return 0
        Next
        ' Works on copies, so the caller's array is not changed. MatA holds the current rows, and
        ' MatB receives each updated row before it is copied back.
        Dim _MatrixA(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        Dim _MatrixB(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _MatrixA(i, j) = MatrixA._Matrix(i, j)
                _MatrixB(i, j) = MatrixA._Matrix(i, j)
            Next
        Next
        Dim MatA As New Matrix(_MatrixA, MatrixA.Rows, MatrixA.Columns)
        Dim MatB As New Matrix(_MatrixB, MatrixA.Rows, MatrixA.Columns)
        Dim r As Long
        For i As Long = 0 To MatA.Rows - 2
            ' A zero pivot is replaced by the first lower row with a nonzero entry in this column.
            ' If there is none, the column is zero on and below the diagonal and the determinant
            ' is 0.
            If MatA._Matrix(i, i) = 0 Then
                iAllZero = True
                For r = i + 1 To MatA.Rows - 1
                    If Not (MatA._Matrix(r, i) = 0) Then
                        iAllZero = False
                        Exit For
                    End If
                Next
                If iAllZero Then Return 0
                Dim tmp As Double
                ' Swaps rows i and r and negates the row moved down. The swap flips the
                ' determinant's sign and the negation flips it back, so no sign has to be tracked.
                ' Columns left of i are already zero in both rows.
                For j As Long = i To MatA.Columns - 1
                    tmp = (MatA._Matrix(i, j) * (-1))
                    MatA._Matrix(i, j) = MatA._Matrix(r, j)
                    MatA._Matrix(r, j) = tmp
                    MatB._Matrix(i, j) = MatA._Matrix(i, j)
                    MatB._Matrix(r, j) = MatA._Matrix(r, j)
                Next
            End If
            ' Subtracts the multiple of pivot row i that clears column i in every lower row. This
            ' leaves an upper-triangular matrix with the same determinant.
            For j As Long = i + 1 To MatA.Rows - 1
                For k As Long = i To MatA.Columns - 1
                    MatB._Matrix(j, k) = MatA._Matrix(j, k) - (((MatA._Matrix(j, i) / MatA._Matrix(i, i)) * MatA._Matrix(i, k)))
                Next
                For k As Long = i To MatA.Columns - 1
                    MatA._Matrix(j, k) = MatB._Matrix(j, k)
                Next
            Next
        Next
        ' The determinant of the triangular result is the product of its diagonal entries.
        MatrixDeterminant = 1
        For k As Long = 0 To MatB.Rows - 1
            For j As Long = 0 To MatB.Columns - 1
                If k = j Then
                    MatrixDeterminant = MatrixDeterminant * MatB._Matrix(k, j)
                End If
            Next
        Next

    End Function
    ''' <summary>
    ''' Builds the transpose of the cofactor matrix, where each cofactor is the signed determinant
    ''' of a minor. 1×1 and non-square input give the default Matrix.
    ''' </summary>
    Public Function MatrixAdjoint(ByVal MatrixA As Matrix) As Matrix
        Dim _OutputMatrix As New Matrix
        If (Not (MatrixA.Columns = MatrixA.Rows)) Or (MatrixA.Rows = 1) Then Return _OutputMatrix
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        Dim tmp As New Matrix(_Matrix, MatrixA.Rows, MatrixA.Columns)
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                ' (-1)^(i+j) alternates the sign in a checkerboard, so entries (0,1) and (1,0) are
                ' negated. For [[a,b],[c,d]] the cofactors are [[d,-c],[-b,a]].
                tmp._Matrix(i, j) = ((-1) ^ (i + j)) * MatrixDeterminant(MatrixMinor(MatrixA, i, j))
            Next
        Next
        _OutputMatrix = MatrixTranspose(tmp)
        MatrixAdjoint = _OutputMatrix
    End Function
    Public Function MatrixMinor(ByVal MatrixA As Matrix, ByVal Row As Long, ByVal Column As Long) As Matrix
        Dim _OutputMatrix As New Matrix
        ' Row and Column are zero-based. Any index past the last row or column gives the default
        ' Matrix.
        If (Not (MatrixA.Columns = MatrixA.Rows)) Or (MatrixA.Rows = 1) Or (Row > MatrixA.Rows - 1) Or (Column > MatrixA.Columns - 1) Then Return _OutputMatrix
        Dim _Matrix(MatrixA.Rows - 1, MatrixA.Columns - 1) As Double
        For i As Long = 0 To MatrixA.Rows - 1
            For j As Long = 0 To MatrixA.Columns - 1
                _Matrix(i, j) = MatrixA._Matrix(i, j)
            Next
        Next
        ' The backing array keeps the full N×N size, pre-filled with A's values. Only the top-left
        ' (N-1)×(N-1) block is rewritten, so callers must go by Rows and Columns.
        _OutputMatrix = New Matrix(_Matrix, MatrixA.Rows - 1, MatrixA.Columns - 1)
        For i As Long = 0 To MatrixA.Rows - 2
            Dim offsetR As Long = 0
            ' Rows and columns at or past the removed index read from one step further along. For
            ' a 3×3 input with Row=1 and Column=0, result (1,0) comes from A(2,1).
            If i >= Row Then offsetR = 1
            For j As Long = 0 To MatrixA.Columns - 2
                Dim offsetC As Long = 0
                If j >= Column Then offsetC = 1
                _OutputMatrix._Matrix(i, j) = MatrixA._Matrix(i + offsetR, j + offsetC)
            Next
        Next
        MatrixMinor = _OutputMatrix
    End Function
End Module
