''' <summary>
''' Runs 002_ExcelStatistics against a folder of five test workbooks and checks the CM-Data sheet it
''' writes to all.xls, the names listed on standard output, the message boxes and the exit code. Of
''' the constructor's files, cm-01 to cm-03 have sheet Data, cm-04 lacks it and cm-05 is .xlsx, and
''' the expectations name only cm-01 to cm-03. With "NULL" as the last argument the result is read
''' from an all_data folder beside the workbooks; without it, from the temp folder, and the program
''' waits until the user closes all.xls.
''' </summary>
Public Class ExcelStatisticsTests
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Temp As String = NewFolder()

    ' Three workbooks with sheet Data, one without it, one of another extension.
    Public Sub New()
        MakeWorkbook(Folder & "/cm-01.xls", "Data!B3=1", "Data!C3=2.5", "Data!D4=text", "Data!D7=4")
        MakeWorkbook(Folder & "/cm-02.xls", "Data!C5=10")
        MakeWorkbook(Folder & "/cm-03.xls", "Data!B3=20", "Data!E3=99")
        MakeWorkbook(Folder & "/cm-04.xls", "Other!B3=30")
        MakeWorkbook(Folder & "/cm-05.xlsx", "Data!B3=40")
    End Sub

    ' CM-Data's rows as "A B D", and B1 of the first sheet.
    Private Shared Function Result(workbook As String) As String()
        Dim data = ReadSheet(workbook, "CM-Data")
        ' Each CM-Data row reads as name, workbook and value, where the name holds sheet, row and
        ' column, so B3 of Data gives Data_3_2.
        Dim rows = Enumerable.Range(1, data.LastRowNum + 1).Select(Function(r) Cell(data, "A" & r).StringCellValue & " " & Cell(data, "B" & r).StringCellValue & " " & Cell(data, "D" & r).NumericCellValue.ToString(CultureInfo.InvariantCulture))
        Dim count = Cell(data.Workbook.GetSheetAt(0), "B1").NumericCellValue
        Return rows.Concat({"B1=" & count}).ToArray()
    End Function

    <Fact>
    Public Sub CollectsTheBlockOfEveryWorkbookWithTheSheet()
        Dim running = Start("002_ExcelStatistics", Temp, "", Win(Folder & "/cm-02.xls"), "Data", "B3", "D7", "NULL")
        Assert.True(running.WaitForExit(60000))
        Assert.Equal({"cm-01", "cm-02", "cm-03"}, running.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l.StartsWith("cm")))
        Assert.DoesNotContain("run macro", running.StandardError.ReadToEnd())
        Dim workbook = Folder & "/all_data/all.xls"
        ' For block B3:D7, cm-01 gives B3, C3 and D7 but not its text cell D4, cm-02 gives C5, and
        ' cm-03 gives B3 but not E3; B1 counts these five rows.
        Assert.Equal({"Data_3_2 cm-01 1", "Data_3_3 cm-01 2.5", "Data_7_4 cm-01 4", "Data_5_3 cm-02 10", "Data_3_2 cm-03 20", "B1=5"}, Result(workbook))
        Dim statistics = ReadSheet(workbook, "CM-Data").Workbook.GetSheetAt(0)
        Assert.Equal("IF(C5<>"""",D5-C5,"""")", Cell(statistics, "G5").CellFormula)
        Assert.True(statistics.IsColumnHidden(8) And statistics.IsColumnHidden(12))
    End Sub

    <Fact>
    Public Sub RowAndColumnNumbersGiveOneCell()
        Dim running = Start("002_ExcelStatistics", Temp, "", Win(Folder & "/cm-01.xls"), "Data", "3", "3", "NULL")
        Assert.True(running.WaitForExit(60000))
        ' Row 3, column 3 is C3; cm-02 and cm-03 have no value there, leaving a single row.
        Assert.Equal({"Data_3_3 cm-01 2.5", "B1=1"}, Result(Folder & "/all_data/all.xls"))
    End Sub

    <Fact>
    Public Sub WithoutNullRunsMakro1AndWaitsUntilAllIsClosed()
        ' The empty line is taken as one user action that does nothing, so the process must still
        ' be running afterwards.
        Dim running = Start("002_ExcelStatistics", Temp, vbLf, Win(Folder & "/cm-01.xls"), "Data", "B3", "B3")
        Assert.False(running.WaitForExit(5000))
        running.StandardInput.WriteLine("close all.xls")
        Assert.True(running.WaitForExit(10000))
        Assert.Contains("run macro all.xls!Makro1", running.StandardError.ReadToEnd())
        Assert.Equal({"Data_3_2 cm-01 1", "Data_3_2 cm-03 20", "B1=2"}, Result(Temp & "/all.xls"))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsTheUserPicksFileSheetAndBlock()
        ' Standard input answers the open dialog, then selects E3:B3 on "data", which the stub
        ' turns into B3:E3 on sheet Data, then closes cm-03.xls.
        Dim running = Start("002_ExcelStatistics", Temp, Win(Folder & "/cm-03.xls") & vbLf & "select data!E3:B3" & vbLf & "close cm-03.xls" & vbLf)
        running.StandardInput.Close()
        Assert.Equal(2, DismissMessages(running, "ExcelStatistics"))
        Assert.Equal({"Data_3_2 cm-01 1", "Data_3_3 cm-01 2.5", "Data_3_2 cm-03 20", "Data_3_5 cm-03 99", "B1=4"}, Result(Temp & "/all.xls"))
    End Sub

    <Fact>
    Public Sub CancelledDialogEndsWithoutError()
        Dim running = Start("002_ExcelStatistics", Temp, vbLf)
        Assert.Equal(1, DismissMessages(running, "ExcelStatistics"))
        Assert.Equal(0, running.ExitCode)
    End Sub

    <Fact>
    Public Sub UnreadableWorkbookAfterTheFirstStopsTheRun()
        File.WriteAllText(Folder & "/cm-06.xls", "not a workbook")
        Dim running = Start("002_ExcelStatistics", Temp, "", Win(Folder & "/cm-01.xls"), "Data", "B3", "D7", "NULL")
        Assert.True(running.WaitForExit(60000))
        Assert.NotEqual(0, running.ExitCode)
    End Sub
End Class
