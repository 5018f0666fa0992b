' Stand-in for the ILNumerics library (not served): the arrays, complex numbers and ILMath
' functions the program uses. pinv and multiply hand on to MathNet.Numerics.
Imports MathNet.Numerics.LinearAlgebra
Imports NComplex = System.Numerics.Complex

Namespace ILNumerics

    ''' <summary>
    ''' A complex number with the public fields real and imag.
    ''' </summary>
    Public Structure complex
        Public real As Double
        Public imag As Double

        Public Sub New(real As Double, imag As Double)
            Me.real = real
            Me.imag = imag
        End Sub

        Public Shared Operator -(a As complex, b As complex) As complex
            Return New complex(a.real - b.real, a.imag - b.imag)
        End Operator

        Public Shared Operator *(a As complex, b As complex) As complex
            Return New complex(a.real * b.real - a.imag * b.imag, a.real * b.imag + a.imag * b.real)
        End Operator
    End Structure

    ''' <summary>
    ''' A two-dimensional array, stored column by column. A vector is one column; a scalar is 1×1.
    ''' Setting an element past the end grows the array, the new elements being zero.
    ''' </summary>
    Public Class ILArray(Of T)
        Private mData As T(,)

        Public Sub New(rows As Integer, columns As Integer)
            mData = New T(rows - 1, columns - 1) {}
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return mData.Length
            End Get
        End Property

        Public ReadOnly Property Rows As Integer
            Get
                Return mData.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property Columns As Integer
            Get
                Return mData.GetLength(1)
            End Get
        End Property

        ''' <summary>
        ''' Element by its place in column order.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Long) As T
            Get
                ' Unlike ILNumerics, whose indexers return an array, this indexer and the
                ' two-index one return the element itself. Index 5 in a 3-row array reads row 2,
                ' column 1, since 5 Mod 3 = 2 and 5 \ 3 = 1.
                Return mData(CInt(index Mod Rows), CInt(index \ Rows))
            End Get
        End Property

        Default Public Property Item(row As Long, column As Long) As T
            Get
                Return mData(CInt(row), CInt(column))
            End Get
            Set(value As T)
                SetValue(value, CInt(row), CInt(column))
            End Set
        End Property

        Public Function GetValue(row As Integer, column As Integer) As T
            Return mData(row, column)
        End Function

        Public Sub SetValue(value As T, row As Integer, column As Integer)
            If row >= Rows OrElse column >= Columns Then Grow(Math.Max(row + 1, Rows), Math.Max(column + 1, Columns))
            mData(row, column) = value
        End Sub

        Private Sub Grow(rows As Integer, columns As Integer)
            Dim grown = New T(rows - 1, columns - 1) {}
            For i As Integer = 0 To Me.Rows - 1
                For j As Integer = 0 To Me.Columns - 1
                    grown(i, j) = mData(i, j)
                Next
            Next
            mData = grown
        End Sub

        Public Shared Widening Operator CType(values As T()) As ILArray(Of T)
            Dim result As New ILArray(Of T)(values.Length, 1)
            For i As Integer = 0 To values.Length - 1
                result.mData(i, 0) = values(i)
            Next
            Return result
        End Operator

        Public Shared Widening Operator CType(values As Double(,)) As ILArray(Of T)
            Dim result As New ILArray(Of T)(values.GetLength(0), values.GetLength(1))
            For i As Integer = 0 To result.Rows - 1
                For j As Integer = 0 To result.Columns - 1
                    result.mData(i, j) = ConvertValue(values(i, j))
                Next
            Next
            Return result
        End Operator

        Public Shared Widening Operator CType(value As T) As ILArray(Of T)
            Dim result As New ILArray(Of T)(1, 1)
            result.mData(0, 0) = value
            Return result
        End Operator

        ''' <summary>
        ''' The result takes a's shape and reads b at the same places. ILNumerics broadcasts a
        ''' scalar operand, but here a b with fewer rows or columns than a throws, and any extra
        ''' rows or columns of b are ignored.
        ''' </summary>
        Public Shared Operator -(a As ILArray(Of T), b As ILArray(Of T)) As ILArray(Of T)
            Dim result As New ILArray(Of T)(a.Rows, a.Columns)
            For i As Integer = 0 To a.Rows - 1
                For j As Integer = 0 To a.Columns - 1
                    If GetType(T) Is GetType(complex) Then
                        result.mData(i, j) = CType(CObj(CType(CObj(a.mData(i, j)), complex) - CType(CObj(b.mData(i, j)), complex)), T)
                    Else
                        result.mData(i, j) = CType(CObj(CDbl(CObj(a.mData(i, j))) - CDbl(CObj(b.mData(i, j)))), T)
                    End If
                Next
            Next
            Return result
        End Operator

        ''' <summary>
        ''' Only a complex scalar on the left is accepted. ILNumerics also multiplies by real
        ''' scalars and multiplies two arrays element by element.
        ''' </summary>
        Public Shared Operator *(factor As complex, a As ILArray(Of T)) As ILArray(Of T)
            Dim result As New ILArray(Of T)(a.Rows, a.Columns)
            For i As Integer = 0 To a.Rows - 1
                For j As Integer = 0 To a.Columns - 1
                    result.mData(i, j) = ConvertValue(factor * CType(CObj(a.mData(i, j)), complex))
                Next
            Next
            Return result
        End Operator

        Friend Shared Function ConvertValue(value As Object) As T
            If GetType(T) Is GetType(complex) AndAlso TypeOf value Is Double Then Return CType(CObj(New complex(CDbl(value), 0)), T)
            Return CType(value, T)
        End Function
    End Class

    ''' <summary>
    ''' An input argument: any ILArray converts to it.
    ''' </summary>
    Public Class ILInArray(Of T)
        Friend ReadOnly Array As ILArray(Of T)

        Private Sub New(array As ILArray(Of T))
            Me.Array = array
        End Sub

        Public Shared Widening Operator CType(array As ILArray(Of T)) As ILInArray(Of T)
            Return New ILInArray(Of T)(array)
        End Operator
    End Class

    Public Module ILMath

        Public Function eye(rows As Integer, columns As Integer) As ILArray(Of Double)
            Dim result As New ILArray(Of Double)(rows, columns)
            For i As Integer = 0 To Math.Min(rows, columns) - 1
                result(i, i) = 1.0
            Next
            Return result
        End Function

        Public Function tocomplex(a As ILArray(Of Double)) As ILArray(Of complex)
            Dim result As New ILArray(Of complex)(a.Rows, a.Columns)
            For i As Integer = 0 To a.Rows - 1
                For j As Integer = 0 To a.Columns - 1
                    result(i, j) = New complex(a(i, j), 0)
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Moore-Penrose pseudo-inverse.
        ''' </summary>
        Public Function pinv(a As ILInArray(Of complex)) As ILArray(Of complex)
            Return FromMatrix(ToMatrix(a.Array).PseudoInverse())
        End Function

        ''' <summary>
        ''' Matrix product a·b.
        ''' </summary>
        Public Function multiply(a As ILArray(Of complex), b As ILArray(Of complex)) As ILArray(Of complex)
            Return FromMatrix(ToMatrix(a) * ToMatrix(b))
        End Function

        Private Function ToMatrix(a As ILArray(Of complex)) As Matrix(Of NComplex)
            Return Matrix(Of NComplex).Build.Dense(a.Rows, a.Columns, Function(i, j) New NComplex(a(i, j).real, a(i, j).imag))
        End Function

        Private Function FromMatrix(m As Matrix(Of NComplex)) As ILArray(Of complex)
            Dim result As New ILArray(Of complex)(m.RowCount, m.ColumnCount)
            For i As Integer = 0 To m.RowCount - 1
                For j As Integer = 0 To m.ColumnCount - 1
                    result(i, j) = New complex(m(i, j).Real, m(i, j).Imaginary)
                Next
            Next
            Return result
        End Function
    End Module

End Namespace
