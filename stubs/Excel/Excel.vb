' Stand-in for Excel (a host program) as the report code drives it through
' Microsoft.Office.Interop.Excel: the application, workbooks, sheets and ranges it uses, handing on
' to NPOI to open the .xlsx or .xls template, fill its cells and save the workbook.
Imports System.IO
Imports NPOI.SS
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum

    ''' <summary>
    ''' One Excel session.
    ''' </summary>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()

        ''' <summary>
        ''' Ends the session; the report code has closed its workbook by then.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>
        ''' Opens an .xlsx or .xls workbook in its own format. The file itself is only written by a
        ''' later SaveAs.
        ''' </summary>
        Public Function Open(Filename As String) As Workbook
            Using stream As New FileStream(Filename, FileMode.Open, FileAccess.Read)
                Return New Workbook(WorkbookFactory.Create(stream))
            End Using
        End Function
    End Class

    Public Class Workbook
        Private mBook As IWorkbook

        Friend Sub New(book As IWorkbook)
            mBook = book
            Sheets = New Sheets(book)
        End Sub

        Public ReadOnly Property Sheets As Sheets

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        ''' <summary>
        ''' Saves the workbook in its own format, or as .xlsx when FileFormat asks for it: the sheets
        ''' of an .xls workbook, with their values and formulas, are then taken into an .xlsx one.
        ''' </summary>
        Public Sub SaveAs(Filename As String, Optional FileFormat As XlFileFormat = Nothing, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            If FileFormat = XlFileFormat.xlOpenXMLWorkbook AndAlso Not TypeOf mBook Is XSSFWorkbook Then mBook = ToXlsx(mBook)
            Using stream As New FileStream(Filename, FileMode.Create)
                mBook.Write(stream)
            End Using
        End Sub

        Private Shared Function ToXlsx(book As IWorkbook) As IWorkbook
            Dim converted As New XSSFWorkbook()
            For s As Integer = 0 To book.NumberOfSheets - 1
                Dim sheet As ISheet = converted.CreateSheet(book.GetSheetAt(s).SheetName)
                For Each row As IRow In book.GetSheetAt(s)
                    Dim newRow As IRow = sheet.CreateRow(row.RowNum)
                    For Each cell As ICell In row.Cells
                        Dim newCell As ICell = newRow.CreateCell(cell.ColumnIndex)
                        Select Case cell.CellType
                            Case CellType.Numeric : newCell.SetCellValue(cell.NumericCellValue)
                            Case CellType.String : newCell.SetCellValue(cell.StringCellValue)
                            Case CellType.Boolean : newCell.SetCellValue(cell.BooleanCellValue)
                            Case CellType.Formula : newCell.SetCellFormula(cell.CellFormula)
                        End Select
                    Next
                Next
            Next
            Return converted
        End Function

        ''' <summary>
        ''' Closes the workbook without saving it.
        ''' </summary>
        Public Sub Close(SaveChanges As Boolean)
            mBook.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The worksheets of a workbook in tab order, indexed from 1 or by name.
    ''' </summary>
    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly mBook As IWorkbook

        Friend Sub New(book As IWorkbook)
            mBook = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mBook.NumberOfSheets
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return New Worksheet(mBook.GetSheet(CStr(Index)))
                Return New Worksheet(mBook.GetSheetAt(CInt(Index) - 1))
            End Get
        End Property

        ''' <summary>
        ''' Adds a worksheet named SheetN (the first N free) right after the given one.
        ''' </summary>
        Public Function Add(After As Object) As Object
            Dim number As Integer = Count + 1
            While mBook.GetSheet("Sheet" & number) IsNot Nothing
                number += 1
            End While
            Dim sheet As ISheet = mBook.CreateSheet("Sheet" & number)
            mBook.SetSheetOrder(sheet.SheetName, mBook.GetSheetIndex(DirectCast(After, Worksheet).Sheet) + 1)
            Return New Worksheet(sheet)
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For s As Integer = 0 To mBook.NumberOfSheets - 1
                Yield New Worksheet(mBook.GetSheetAt(s))
            Next
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(sheet As ISheet)
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(value As String)
                Sheet.Workbook.SetSheetName(Sheet.Workbook.GetSheetIndex(Sheet), value)
            End Set
        End Property

        ''' <summary>
        ''' All the cells of the sheet.
        ''' </summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, 0, 0, SpreadsheetVersion.EXCEL2007.LastRowIndex, SpreadsheetVersion.EXCEL2007.LastColumnIndex)
            End Get
        End Property

        ''' <summary>
        ''' The smallest range that holds both corners, each an address such as "K11" or a Range.
        ''' </summary>
        Public ReadOnly Property Range(Cell1 As Object, Cell2 As Object) As Range
            Get
                Dim first As Integer() = Corner(Cell1)
                Dim last As Integer() = Corner(Cell2)
                Return New Range(Sheet, Math.Min(first(0), last(0)), Math.Min(first(1), last(1)), Math.Max(first(2), last(2)), Math.Max(first(3), last(3)))
            End Get
        End Property

        ''' <summary>
        ''' First row, first column, last row and last column, counted from 0.
        ''' </summary>
        Private Shared Function Corner(cell As Object) As Integer()
            If TypeOf cell Is Range Then
                Dim area As Range = DirectCast(cell, Range)
                Return {area.FirstRow, area.FirstColumn, area.LastRow, area.LastColumn}
            End If
            Dim address As New CellReference(CStr(cell))
            Return {address.Row, address.Col, address.Row, address.Col}
        End Function
    End Class

    ''' <summary>
    ''' A block of cells, its rows and columns counted from 0 in the sheet.
    ''' </summary>
    Public Class Range
        Private ReadOnly mSheet As ISheet
        Friend ReadOnly FirstRow, FirstColumn, LastRow, LastColumn As Integer

        Friend Sub New(sheet As ISheet, firstRow As Integer, firstColumn As Integer, lastRow As Integer, lastColumn As Integer)
            mSheet = sheet
            Me.FirstRow = firstRow
            Me.FirstColumn = firstColumn
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
        End Sub

        ''' <summary>
        ''' The cell at that row and column, counted from 1 at the range's top left corner. Setting
        ''' it sets the cell's value.
        ''' </summary>
        Default Public Property Item(RowIndex As Integer, ColumnIndex As Integer) As Object
            Get
                Return New Range(mSheet, FirstRow + RowIndex - 1, FirstColumn + ColumnIndex - 1, FirstRow + RowIndex - 1, FirstColumn + ColumnIndex - 1)
            End Get
            Set(value As Object)
                SetValue(Cell(FirstRow + RowIndex - 1, FirstColumn + ColumnIndex - 1), value)
            End Set
        End Property

        ''' <summary>
        ''' A two-dimensional array fills the range from its top left corner, one element a cell.
        ''' </summary>
        Public WriteOnly Property Value As Object
            Set(value As Object)
                Dim values As Array = DirectCast(value, Array)
                For r As Integer = 0 To Math.Min(values.GetLength(0), LastRow - FirstRow + 1) - 1
                    For c As Integer = 0 To Math.Min(values.GetLength(1), LastColumn - FirstColumn + 1) - 1
                        SetValue(Cell(FirstRow + r, FirstColumn + c), values.GetValue(r, c))
                    Next
                Next
            End Set
        End Property

        ''' <summary>
        ''' Empties the cells and keeps their formats.
        ''' </summary>
        Public Sub ClearContents()
            For Each usedCell As ICell In UsedCells()
                usedCell.SetBlank()
            Next
        End Sub

        ''' <summary>
        ''' Empties the cells and removes their formats.
        ''' </summary>
        Public Sub Clear()
            For Each usedCell As ICell In UsedCells()
                usedCell.Row.RemoveCell(usedCell)
            Next
        End Sub

        ''' <summary>
        ''' The cells of the range that the sheet holds.
        ''' </summary>
        Private Function UsedCells() As List(Of ICell)
            Dim found As New List(Of ICell)
            For r As Integer = FirstRow To Math.Min(LastRow, mSheet.LastRowNum)
                Dim row As IRow = mSheet.GetRow(r)
                If row Is Nothing Then Continue For
                For c As Integer = FirstColumn To Math.Min(LastColumn, row.LastCellNum - 1)
                    If row.GetCell(c) IsNot Nothing Then found.Add(row.GetCell(c))
                Next
            Next
            Return found
        End Function

        Private Function Cell(row As Integer, column As Integer) As ICell
            Dim sheetRow As IRow = If(mSheet.GetRow(row), mSheet.CreateRow(row))
            Return If(sheetRow.GetCell(column), sheetRow.CreateCell(column))
        End Function

        ''' <summary>
        ''' Text is stored as text, without the leading apostrophe that in Excel marks a text; any
        ''' other value as a number.
        ''' </summary>
        Private Shared Sub SetValue(cell As ICell, value As Object)
            If TypeOf value Is String Then
                Dim text As String = CStr(value)
                cell.SetCellValue(If(text.StartsWith("'"), text.Substring(1), text))
            Else
                cell.SetCellValue(CDbl(value))
            End If
        End Sub
    End Class

End Namespace
