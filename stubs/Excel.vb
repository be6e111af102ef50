' Stand-in for Microsoft Excel ("Excel.Application"), which cannot run here: no window and no VBA,
' but the workbook work is real, on the .xls/.xlsx files, through NPOI. The user of a visible Excel
' acts through standard input, one action a line; a macro run is reported on standard error.

<ProgId("Excel.Application")>
Public Class Application
    Public Property Visible As Boolean
    Public Property DisplayAlerts As Boolean
    Public Property Calculation As Integer
    Public ReadOnly Property Workbooks As New Workbooks(Me)
    Public Property ActiveWorkbook As Workbook

    Public ReadOnly Property hWnd As Integer
        Get
            ' Gives the process id, where Excel gives the handle of its main window.
            Return Process.GetCurrentProcess().Id
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return ActiveWorkbook.Worksheets(ActiveWorkbook.Book.ActiveSheetIndex + 1)
        End Get
    End Property

    Public ReadOnly Property Selection As Range
        Get
            Return ActiveWorkbook.Selection
        End Get
    End Property

    ' A text address on the active sheet, or the block spanning two cells.
    Public Function Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
        ' With a text first argument the second argument is ignored here, while Excel spans both
        ' addresses, as in Range("A1", "C3").
        If TypeOf cell1 Is String Then Return ActiveSheet.Range(cell1)
        Dim first As Range = cell1, last As Range = cell2
        Return New Range(first.Sheet, first.Row, first.Column, last.Row, last.Column)
    End Function

    Public Sub Calculate()
        For Each wb As Workbook In Workbooks.List
            wb.Book.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll()
        Next
    End Sub

    Public Sub Quit()
        For Each wb As Workbook In Workbooks.List.ToArray()
            wb.Close()
        Next
    End Sub

    ' The open dialog: the chosen path, or False when the user cancels (an empty line).
    Public Function GetOpenFilename(Optional filter As Object = Nothing) As Object
        Console.Error.Write("open (" & filter & "): ")
        Dim path = Console.In.ReadLine()
        If path = "" Then Return False
        Return path
    End Function

    Public Function Run(macro As Object) As Object
        ' Only reports the macro name on standard error and returns Nothing; Excel runs the macro
        ' and returns its result.
        Console.Error.WriteLine("run macro " & macro)
        Return Nothing
    End Function

    ' What the user of the visible Excel does next: "select <sheet>!<range>", "close <workbook>",
    ' an empty line (nothing) or the end of input (closes every workbook).
    Friend Sub UserAction()
        Console.Error.Write("select <sheet>!<range> | close <workbook>: ")
        Dim action = Console.In.ReadLine()
        If action Is Nothing Then
            Quit()
        ElseIf action.StartsWith("select ") Then
            Dim place = action.Substring(7).Split("!"c)
            Dim sheet = ActiveWorkbook.Worksheets(place(0))
            sheet.Select()
            sheet.Range(place(1)).Select()
        ElseIf action.StartsWith("close ") Then
            For Each wb As Workbook In Workbooks.List.ToArray()
                If wb.Name = action.Substring(6) Then wb.Close()
            Next
        End If
    End Sub
End Class

Public Class Workbooks
    Implements IEnumerable
    Friend ReadOnly List As New List(Of Workbook)
    Private ReadOnly App As Application

    Friend Sub New(app As Application)
        Me.App = app
    End Sub

    Public Function Open(path As String) As Workbook
        Dim wb = New Workbook(App, path)
        List.Add(wb)
        App.ActiveWorkbook = wb
        Return wb
    End Function

    ' Going through the workbooks of a visible Excel waits for the user's next action.
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Each enumeration of a visible application first waits for a user action, which Excel's
        ' Workbooks collection does not do.
        If App.Visible Then App.UserAction()
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Application As Application
    Public ReadOnly Property Name As String
    Friend ReadOnly Book As IWorkbook
    Friend Selection As Range
    Private ReadOnly Path As String
    Private ReadOnly Styles As New Dictionary(Of String, ICellStyle)

    Friend Sub New(app As Application, path As String)
        Application = app
        Me.Path = path
        Name = path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1)
        Book = WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(path)))
        Selection = Worksheets(Book.ActiveSheetIndex + 1).Cells(1, 1)
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    Public ReadOnly Property Sheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    Public Sub Save()
        Using stream = File.Create(Path)
            Book.Write(stream)
        End Using
    End Sub

    ' Closes without saving.
    Public Sub Close(Optional saveChanges As Object = Nothing)
        ' The saveChanges argument is ignored and nothing is written, whereas Excel saves the
        ' workbook when it is True.
        Application.Workbooks.List.Remove(Me)
        If Application.ActiveWorkbook Is Me Then Application.ActiveWorkbook = Application.Workbooks.List.LastOrDefault()
    End Sub

    ' The style of a cell with the number format changed, made once for each style and format.
    Friend Function Style(cell As ICell, format As String) As ICellStyle
        Dim key = cell.CellStyle.Index & format
        If Not Styles.ContainsKey(key) Then
            Styles(key) = Book.CreateCellStyle()
            Styles(key).CloneStyleFrom(cell.CellStyle)
            Styles(key).DataFormat = Book.CreateDataFormat().GetFormat(format)
        End If
        Return Styles(key)
    End Function
End Class

Public Class Sheets
    Implements IEnumerable
    Private ReadOnly Workbook As Workbook

    Friend Sub New(workbook As Workbook)
        Me.Workbook = workbook
    End Sub

    ' By 1-based index or by name, the name compared without case.
    Default Public ReadOnly Property Item(index As Object) As Worksheet
        Get
            Dim book = Workbook.Book
            Dim name = TryCast(index, String)
            If name IsNot Nothing Then
                index = 1 + Enumerable.Range(0, book.NumberOfSheets).First(Function(i) String.Equals(book.GetSheetName(i), name, StringComparison.OrdinalIgnoreCase))
            End If
            Return New Worksheet(Workbook, book.GetSheetAt(index - 1))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(1, Workbook.Book.NumberOfSheets).Select(Function(i) Item(i)).GetEnumerator()
    End Function
End Class

Public Class Worksheet
    Friend ReadOnly Workbook As Workbook
    Friend ReadOnly Sheet As ISheet

    Friend Sub New(workbook As Workbook, sheet As ISheet)
        Me.Workbook = workbook
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Sheet.SheetName
        End Get
    End Property

    ' One cell, or the whole sheet when no cell is given.
    Public Function Cells(Optional row As Object = Nothing, Optional column As Object = Nothing) As Range
        Dim version = Sheet.Workbook.SpreadsheetVersion
        If row Is Nothing Then Return New Range(Me, 1, 1, version.MaxRows, version.MaxColumns)
        Return New Range(Me, row, column, row, column)
    End Function

    Public Function Columns(address As String) As Range
        Return Range(address)
    End Function

    Public Sub [Select]()
        Workbook.Book.SetActiveSheet(Workbook.Book.GetSheetIndex(Sheet))
        ' The selection goes back to A1, while Excel restores the cell last selected on that
        ' sheet.
        Workbook.Selection = Cells(1, 1)
    End Sub

    ' An A1 address such as "B3", "B3:D7" or "I:M"; a missing row or column spans the sheet.
    Friend Function Range(address As String) As Range
        Dim corners = address.Replace("$", "").ToUpperInvariant().Split(":"c)
        Dim first = Corner(corners(0), 1, 1)
        Dim last = Corner(corners(corners.Length - 1), Sheet.Workbook.SpreadsheetVersion.MaxRows, Sheet.Workbook.SpreadsheetVersion.MaxColumns)
        Return New Range(Me, first(0), first(1), last(0), last(1))
    End Function

    Private Shared Function Corner(address As String, row As Integer, column As Integer) As Integer()
        Dim letters = address.TrimEnd("0123456789".ToCharArray())
        If letters.Length < address.Length Then row = CInt(address.Substring(letters.Length))
        If letters <> "" Then column = 0
        For Each letter In letters
            column = column * 26 + Asc(letter) - 64
        Next
        Return {row, column}
    End Function
End Class

' A block of cells, rows and columns 1-based as in Excel.
Public Class Range
    Friend ReadOnly Sheet As Worksheet
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Column As Integer
    Private ReadOnly LastRow As Integer
    Private ReadOnly LastColumn As Integer

    Friend Sub New(sheet As Worksheet, row1 As Integer, column1 As Integer, row2 As Integer, column2 As Integer)
        Me.Sheet = sheet
        Row = Math.Min(row1, row2)
        Column = Math.Min(column1, column2)
        LastRow = Math.Max(row1, row2)
        LastColumn = Math.Max(column1, column2)
    End Sub

    Public ReadOnly Property Rows As RangeCount
        Get
            Return New RangeCount(LastRow - Row + 1)
        End Get
    End Property

    Public ReadOnly Property Columns As RangeCount
        Get
            Return New RangeCount(LastColumn - Column + 1)
        End Get
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(Sheet, 1, Column, Sheet.Sheet.Workbook.SpreadsheetVersion.MaxRows, LastColumn)
        End Get
    End Property

    ' The cells of the block; without create only those that exist.
    Private Iterator Function Cells(create As Boolean) As IEnumerable(Of ICell)
        For r = Row - 1 To If(create, LastRow - 1, Math.Min(LastRow - 1, Sheet.Sheet.LastRowNum))
            Dim line = Sheet.Sheet.GetRow(r)
            If line Is Nothing And create Then line = Sheet.Sheet.CreateRow(r)
            If line Is Nothing Then Continue For
            For c = Column - 1 To If(create, LastColumn - 1, Math.Min(LastColumn - 1, line.LastCellNum))
                Dim cell = line.GetCell(c)
                If cell Is Nothing And create Then cell = line.CreateCell(c)
                If cell IsNot Nothing Then Yield cell
            Next
        Next
    End Function

    ' A number as Double, text as String, an empty cell as Nothing.
    Public Property Value As Object
        Get
            ' Only the top left cell is read, whereas Excel returns a two-dimensional array for a
            ' block of several cells; a date comes back as its Double here, not as a Date.
            Dim cell = Sheet.Sheet.GetRow(Row - 1)?.GetCell(Column - 1)
            If cell Is Nothing Then Return Nothing
            Dim type = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
            If type = CellType.Numeric Then Return cell.NumericCellValue
            If type = CellType.String Then Return cell.StringCellValue
            If type = CellType.Boolean Then Return cell.BooleanCellValue
            Return Nothing
        End Get
        Set(value As Object)
            For Each cell In Cells(True)
                If value Is Nothing Then
                    cell.SetBlank()
                ElseIf TypeOf value Is String Then
                    cell.SetCellValue(CStr(value))
                Else
                    ' A Boolean ends up as the number -1 through CDbl, where Excel would store
                    ' TRUE.
                    cell.SetCellValue(CDbl(value))
                End If
            Next
        End Set
    End Property

    ' "=..." stores the formula, "" empties the cells.
    Public WriteOnly Property Formula As String
        Set(value As String)
            For Each cell In Cells(True)
                ' Text that does not start with "=" loses its first character here, while Excel
                ' stores it as a constant.
                If value = "" Then cell.SetBlank() Else cell.SetCellFormula(value.Substring(1))
            Next
        End Set
    End Property

    Public WriteOnly Property NumberFormat As String
        Set(value As String)
            For Each cell In Cells(True)
                cell.CellStyle = Sheet.Workbook.Style(cell, value)
            Next
        End Set
    End Property

    Public WriteOnly Property Hidden As Boolean
        Set(value As Boolean)
            For c = Column - 1 To LastColumn - 1
                Sheet.Sheet.SetColumnHidden(c, value)
            Next
        End Set
    End Property

    ' Empties the cells; their formats stay.
    Public Sub ClearContents()
        For Each cell In Cells(False)
            cell.SetBlank()
        Next
    End Sub

    ' Type 11 (xlCellTypeLastCell): the last row and the last column in use.
    Public Function SpecialCells(type As Integer) As Range
        ' The type argument is ignored, so every call gives the last-cell answer.
        Dim lastRow = 1, lastColumn = 1
        For Each line As IRow In Sheet.Sheet
            lastRow = line.RowNum + 1
            lastColumn = Math.Max(lastColumn, line.LastCellNum)
        Next
        Return New Range(Sheet, lastRow, lastColumn, lastRow, lastColumn)
    End Function

    Public Sub [Select]()
        Sheet.Select()
        Sheet.Workbook.Selection = Me
    End Sub
End Class

Public Class RangeCount
    Public ReadOnly Property Count As Integer

    Friend Sub New(count As Integer)
        Me.Count = count
    End Sub
End Class
