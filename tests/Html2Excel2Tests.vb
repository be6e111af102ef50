''' <summary>
''' Runs 003_html2excel2 on an HTML report and a workbook and checks what it writes into sheet
''' CM-DATA, or the message boxes and exit code when the sheet or the workbook is missing.
''' </summary>
Public Class Html2Excel2Tests
    Private ReadOnly Folder As String = NewFolder()

    Private Function Import(html As String, ParamArray args() As String) As Process
        File.WriteAllText(Path.Combine(Folder, "report.html"), html)
        ' The report and workbook paths come first, and any further arguments follow them.
        Return Start("003_html2excel2", Folder, "", {Win(Folder & "/report.html"), Win(Folder & "/book.xls")}.Concat(args).ToArray())
    End Function

    <Fact>
    Public Sub ImportsParagraphsAndTableRowsIntoCmData()
        MakeWorkbook(Folder & "/book.xls", "CM-DATA!A1=old", "CM-DATA!F9=9")
        Dim running = Import("<p>Report &amp; more &lt;1&gt;</p>" & vbLf &
                             "<tr><td>Temp</td><td>21.5</td><td>5 &deg;C</td></tr>" & vbLf &
                             "<tr><td>x</td><td></td><td>-3</td></tr>" & vbLf &
                             "<tr><td>y</td><td>open</tr>" & vbLf & "</html>" & vbLf)
        Assert.True(running.WaitForExit(60000))
        Dim sheet = ReadSheet(Folder & "/book.xls", "CM-DATA")
        Assert.Equal("Report & more <1>", Cell(sheet, "A1").StringCellValue)
        ' The paragraph lands as text with format "@" and its entities decoded, while number cells
        ' keep "General".
        Assert.Equal("@", Cell(sheet, "A1").CellStyle.GetDataFormatString())
        Assert.Equal("Temp", Cell(sheet, "A2").StringCellValue)
        Assert.Equal(21.5, Cell(sheet, "B2").NumericCellValue)
        Assert.Equal("General", Cell(sheet, "B2").CellStyle.GetDataFormatString())
        Assert.Equal("5 °C", Cell(sheet, "C2").StringCellValue)
        Assert.Equal("x", Cell(sheet, "A3").StringCellValue)
        Assert.Equal(-3.0, Cell(sheet, "C3").NumericCellValue)
        Assert.Equal("y", Cell(sheet, "A4").StringCellValue)
        ' F9 held 9 before the import, so a blank or absent F9 shows that old content outside the
        ' imported rows is gone.
        Assert.Null(Cell(sheet, "F9"))
    End Sub

    <Fact>
    Public Sub MissingSheetShowsTwoMessagesAndWritesNothing()
        MakeWorkbook(Folder & "/book.xls", "CM-DATA!A1=old")
        ' The extra argument names a sheet the workbook lacks, and A1 must keep its old text.
        Dim running = Import("<p>new</p>" & vbLf & "</html>" & vbLf, "Missing")
        Assert.Equal(2, DismissMessages(running, "html2excel2"))
        Assert.Equal("old", Cell(ReadSheet(Folder & "/book.xls", "CM-DATA"), "A1").StringCellValue)
    End Sub

    <Fact>
    Public Sub MissingWorkbookShowsTheErrorAndExitsWith1()
        Dim running = Import("<p>new</p>" & vbLf & "</html>" & vbLf)
        Assert.Equal(1, DismissMessages(running, "html2excel2"))
        Assert.Equal(1, running.ExitCode)
    End Sub
End Class
