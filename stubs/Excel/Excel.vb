' Stand-in for Excel (a host program) as the report code drives it through
' Microsoft.Office.Interop.Excel: the application, workbooks, sheets and ranges it uses, handing on
' to ClosedXML to open the .xlsx template, fill its cells and save the workbook.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    ''' <summary>
    ''' One Excel session. Quit closes, unsaved, the workbooks still open in it.
    ''' </summary>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()

        Public Sub Quit()
            For Each book In Workbooks.OpenBooks.ToArray()
                book.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly OpenBooks As New List(Of Workbook)

        ''' <summary>
        ''' Opens an .xlsx workbook; the file itself is only written by a later Save.
        ''' </summary>
        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook(Me, New XLWorkbook(Filename))
            OpenBooks.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly mBooks As Workbooks
        Private ReadOnly mBook As XLWorkbook

        Friend Sub New(books As Workbooks, book As XLWorkbook)
            mBooks = books
            mBook = book
            Sheets = New Sheets(book)
        End Sub

        Public ReadOnly Property Sheets As Sheets

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        Public Sub SaveAs(Filename As String, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            mBook.SaveAs(Filename)
        End Sub

        Public Sub Close(SaveChanges As Boolean)
            If SaveChanges Then mBook.Save()
            mBook.Dispose()
            mBooks.OpenBooks.Remove(Me)
        End Sub
    End Class

    ''' <summary>
    ''' The worksheets of a workbook in tab order, indexed from 1 or by name.
    ''' </summary>
    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly mBook As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            mBook = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mBook.Worksheets.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return New Worksheet(mBook.Worksheet(CStr(Index)))
                Return New Worksheet(mBook.Worksheet(CInt(Index)))
            End Get
        End Property

        ''' <summary>
        ''' Adds a worksheet named SheetN (the first N free) right after the given one.
        ''' </summary>
        Public Function Add(After As Object) As Object
            Dim number = Count + 1
            While mBook.Worksheets.Contains("Sheet" & number)
                number += 1
            End While
            Return New Worksheet(mBook.Worksheets.Add("Sheet" & number, DirectCast(After, Worksheet).Sheet.Position + 1))
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each sheet In mBook.Worksheets.OrderBy(Function(s) s.Position).ToArray()
                Yield New Worksheet(sheet)
            Next
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        ''' <summary>
        ''' All the cells of the sheet.
        ''' </summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
            End Get
        End Property

        ''' <summary>
        ''' The range given by an address such as "A1:K11", or the smallest one holding both
        ''' corners, each an address or a Range.
        ''' </summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first = Corner(Cell1)
                Dim last = If(Cell2 Is Nothing, first, Corner(Cell2))
                Return New Range(Sheet.Range(
                    Math.Min(first.FirstAddress.RowNumber, last.FirstAddress.RowNumber),
                    Math.Min(first.FirstAddress.ColumnNumber, last.FirstAddress.ColumnNumber),
                    Math.Max(first.LastAddress.RowNumber, last.LastAddress.RowNumber),
                    Math.Max(first.LastAddress.ColumnNumber, last.LastAddress.ColumnNumber)))
            End Get
        End Property

        Private Function Corner(cell As Object) As IXLRangeAddress
            If TypeOf cell Is Range Then Return DirectCast(cell, Range).Cells.RangeAddress
            Return Sheet.Range(CStr(cell)).RangeAddress
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Cells As IXLRange

        Friend Sub New(cells As IXLRange)
            Me.Cells = cells
        End Sub

        ''' <summary>
        ''' The cell at that row and column, counted from 1 at the range's top left corner. Setting
        ''' it sets the cell's value.
        ''' </summary>
        Default Public Property Item(RowIndex As Integer, ColumnIndex As Integer) As Object
            Get
                Return New Range(Cells.Cell(RowIndex, ColumnIndex).AsRange())
            End Get
            Set(value As Object)
                SetValue(Cells.Cell(RowIndex, ColumnIndex), value)
            End Set
        End Property

        ''' <summary>
        ''' A two-dimensional array fills the range from its top left corner, one element a cell;
        ''' any other value goes into every cell.
        ''' </summary>
        Public WriteOnly Property Value As Object
            Set(value As Object)
                Dim values = TryCast(value, Array)
                If values IsNot Nothing AndAlso values.Rank = 2 Then
                    Dim rows = Math.Min(values.GetLength(0), Cells.RowCount())
                    Dim columns = Math.Min(values.GetLength(1), Cells.ColumnCount())
                    For r = 0 To rows - 1
                        For c = 0 To columns - 1
                            SetValue(Cells.Cell(r + 1, c + 1), values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c))
                        Next
                    Next
                Else
                    For Each cell In Cells.Cells()
                        SetValue(cell, value)
                    Next
                End If
            End Set
        End Property

        ''' <summary>
        ''' Empties the cells and keeps their formats.
        ''' </summary>
        Public Sub ClearContents()
            Cells.Clear(XLClearOptions.Contents)
        End Sub

        ''' <summary>
        ''' Empties the cells and removes their formats.
        ''' </summary>
        Public Sub Clear()
            Cells.Clear(XLClearOptions.All)
        End Sub

        ''' <summary>
        ''' As in Excel, a text that starts with an apostrophe is stored as text without it.
        ''' </summary>
        Private Shared Sub SetValue(cell As IXLCell, value As Object)
            Dim text = TryCast(value, String)
            If text IsNot Nothing AndAlso text.StartsWith("'") Then
                cell.SetValue(text.Substring(1))
                cell.Style.IncludeQuotePrefix = True
            Else
                cell.Value = value
            End If
        End Sub
    End Class

End Namespace
