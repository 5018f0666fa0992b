Imports Xunit
Imports ILNumerics
Imports CybeRia.Matrix_Calculation

Public Class MatrixCalculationTests

    Private Shared Function Build(values As Double(,)) As Matrix
        ' Row and column counts are taken from the array's two dimensions.
        Return New Matrix(values, values.GetLength(0), values.GetLength(1))
    End Function

    <Fact>
    Public Sub InverseOfThreeByThreeMatchesKnownInverse()
        ' The determinant is 2·(1·1 − 0·3) + 1·(1·3 − 1·0) = 5, so every expected entry is a
        ' multiple of 1/5. For example, 0.2 = 1/5.
        Dim inverse = MatrixInverse(Build(New Double(,) {{2, 0, 1}, {1, 1, 0}, {0, 3, 1}}))
        Dim expected = New Double(,) {{0.2, 0.6, -0.2}, {-0.2, 0.4, 0.2}, {0.6, -1.2, 0.4}}
        For i = 0 To 2
            For j = 0 To 2
                Assert.Equal(expected(i, j), inverse._Matrix(i, j), 9)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ProductOfTwoByThreeAndThreeByTwo()
        ' The first entry is 1·7 + 2·9 + 3·11 = 58.
        Dim product = MatrixProduct(Build(New Double(,) {{1, 2, 3}, {4, 5, 6}}), Build(New Double(,) {{7, 8}, {9, 10}, {11, 12}}))
        Assert.Equal(2L, product.Rows)
        Assert.Equal(2L, product.Columns)
        Assert.Equal(New Double(,) {{58, 64}, {139, 154}}, product._Matrix)
        ' A 1×2 matrix times a 1×2 matrix does not conform, and the result's _Matrix is Nothing.
        Assert.Null(MatrixProduct(Build(New Double(,) {{1, 2}}), Build(New Double(,) {{1, 2}}))._Matrix)
    End Sub

    <Fact>
    Public Sub DeterminantWithZeroFirstPivotSwapsRows()
        ' Expanding along the first row gives 0 − 1·(8 − 12) + 2·(−3 − 0) = −2. The zero in the
        ' top-left position forces a row swap before elimination.
        Assert.Equal(-2.0, MatrixDeterminant(Build(New Double(,) {{0, 1, 2}, {1, 0, 3}, {4, -3, 8}})), 9)
    End Sub

    <Fact>
    Public Sub SingularMatrixGivesDefaultMatrix()
        ' The second row is twice the first, so the determinant is 0. The result has no data and
        ' zero rows.
        Dim inverse = MatrixInverse(Build(New Double(,) {{1, 2}, {2, 4}}))
        Assert.Null(inverse._Matrix)
        Assert.Equal(0L, inverse.Rows)
    End Sub

    <Fact>
    Public Sub TransposeComplexSwapsRowsAndColumns()
        ' The scalar array is extended by the indexed assignments into one row of three.
        Dim source As ILArray(Of complex) = New complex(0, 0)
        source(0, 0) = New complex(1, 2)
        source(0, 1) = New complex(3, 4)
        source(0, 2) = New complex(5, 6)
        Dim transposed = MatrixTranspose_complex(New Matrix_complex(source, 1, 3))
        Assert.Equal(3L, transposed.Rows)
        ' Element (0,2), 5+6i, moves to (2,0).
        Assert.Equal(5.0, transposed._Matrix(2, 0).real)
        Assert.Equal(6.0, transposed._Matrix(2, 0).imag)
    End Sub

End Class
