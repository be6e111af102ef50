' Starts the programs as the README does, and makes and reads the workbooks they work on. One
' test at a time, as a key press reaches whichever message box is up.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Programs

    ' A new folder for one test.
    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ' Windows-style, as the user gives paths.
    Function Win(path As String) As String
        Return path.Replace("/", "\")
    End Function

    ' Runs e.g. 002_ExcelStatistics from its output folder under Mono, with MONO_IOMAP=all and
    ' temp set to the given folder; what the user types goes to standard input.
    Function Start(program As String, temp As String, input As String, ParamArray args() As String) As Process
        Dim info = New ProcessStartInfo("mono", program.Substring(4) & ".exe " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/bin/", "/" & program & "/src/bin/"),
            .UseShellExecute = False,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("temp") = temp
        Dim running = Process.Start(info)
        running.StandardInput.Write(input)
        Return running
    End Function

    ' Presses Return on each message box until the program ends; the number of boxes seen.
    Function DismissMessages(running As Process, title As String) As Integer
        Dim seen As New HashSet(Of String)
        Do Until running.WaitForExit(300)
            Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name " & title) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim boxes = search.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            seen.UnionWith(boxes)
            If boxes.Any() Then Process.Start("xdotool", "key Return").WaitForExit()
        Loop
        Return seen.Count
    End Function

    ' Cells as "Sheet!B3=value": a number where the value is one, else text; "Sheet" alone adds
    ' an empty sheet.
    Sub MakeWorkbook(path As String, ParamArray cells() As String)
        Dim book As IWorkbook = If(path.EndsWith("x"), New XSSFWorkbook(), New HSSFWorkbook())
        For Each entry In cells
            Dim parts = entry.Split("!"c, "="c)
            Dim sheet = If(book.GetSheet(parts(0)), book.CreateSheet(parts(0)))
            If parts.Length = 1 Then Continue For
            Dim place = New CellReference(parts(1))
            Dim cell = If(sheet.GetRow(place.Row), sheet.CreateRow(place.Row)).CreateCell(place.Col)
            Dim number As Double
            If Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then cell.SetCellValue(number) Else cell.SetCellValue(parts(2))
        Next
        Using stream = File.Create(path)
            book.Write(stream)
        End Using
    End Sub

    Function ReadSheet(path As String, sheet As String) As ISheet
        Return WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(path))).GetSheet(sheet)
    End Function

    ' The cell at an A1 address, Nothing where there is none or it is blank.
    Function Cell(sheet As ISheet, address As String) As ICell
        Dim place = New CellReference(address)
        Dim found = sheet.GetRow(place.Row)?.GetCell(place.Col)
        If found IsNot Nothing AndAlso found.CellType = CellType.Blank Then Return Nothing
        Return found
    End Function
End Module
