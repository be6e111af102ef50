''' <summary>
''' Gathers the numeric values found in one sheet and cell area across the workbooks in a folder,
''' writes them into a copy of a template workbook, and by default runs a macro in that copy. The
''' sheet and area come either from command-line arguments (file, sheet, first cell, last cell,
''' optional NULL) or from a selection the user makes in a visible Excel window, read until that
''' workbook is closed. Three Excel instances are used one after another: one for the selection, one
''' to fill the template, and one to run the macro and wait for the user to close it.
''' </summary>
Module Main

    <STAThread>
    Public Sub Main(ByVal cmdArgs() As String)
        '***********************************
        'Change Layout of console window
        '- Set BackgroundColor to White
        '- Set ForegroundColor to Black
        '- Set Title to Excel-Statistics
        '- Clear Console
        '***********************************


        Console.ForegroundColor = ConsoleColor.Black
        Console.BackgroundColor = ConsoleColor.White
        Console.Title = "Excel-Statistics"
        Console.Clear()

        '***********************************
        'Declare Some variables
        '***********************************

        Dim counter As Object
        Dim row As Object
        Dim column As Object
        Dim data As Object
        Dim test As Object
        Dim k1 As Object
        Dim file As Object
        Dim folder As Object
        Dim loop1 As Object
        Dim work_book As Object
        Dim sheet_check As Object
        Dim work_sheet As Object
        Dim sheetlist As Object
        Dim source_sheet As Object
        ' The scripting runtime is used to create the output folder, copy the template, list the
        ' source folder and write file names to standard output.
        Dim FSO As Object = CreateObject("Scripting.FileSystemObject")
        Dim work_book2 As String
        Dim sheeta As String
        Dim summe As Object
        Dim nummer As String
        Dim strnummer As String
        Dim endrow As Object
        Dim endcolumn As Object
        Dim extension As Object
        Dim fileextension As Object
        Dim excel As Object
        Dim BeginRow As Object
        Dim BeginCol As Object
        Dim strMacro As Object
        Dim outstream As Object
        Dim macrofile As Object
        Dim startmacro As Object
        Dim wbname As Object
        Dim macroworkb As Object
        Dim runworkb As Object
        Dim temp As Object
        '***********************************
        'Copy Template file to system temp folder
        '***********************************
        temp = Environment.GetEnvironmentVariable("temp")
        ' The trailing backslash lets file names be appended directly.
        temp = temp & "\"
        excel = CreateObject("Excel.Application")
        Dim StartUpPath As String
        Dim Folder1 As Object
        Dim file3 As Object
        Dim link As String
        link = Diagnostics.Process.GetCurrentProcess.MainModule.FileName
        ' This keeps the executable's folder with its trailing backslash, e.g. "C:\app\run.exe"
        ' gives "C:\app\", where the template is looked up.
        StartUpPath = Microsoft.VisualBasic.Left(link, InStrRev(link, "\"))

        '***********************************
        'Set variables with path and name to some important files
        '***********************************
        work_book2 = temp & "all.xls"
        excel.Visible = False
        If cmdArgs.Length > 0 Then
            link = cmdArgs(0)
            ' A bare file name is taken from the current folder.
            If InStrRev(link, "\") = 0 Then link = CurDir() & "\" & link
        Else
            MsgBox("Select one of the  Excel-Files, you want to run statistics")
            link = excel.GetOpenFilename("Excel-Files 97-2003 (*.xls), *.xls,Excel-Files (*.xlsx),*.xlsx")
        End If

        ' A cancelled dialog gives False.
        If link <> "" And link <> "False" Then
            ' Folder1 has no trailing backslash; the files directly in it are scanned later.
            Folder1 = Microsoft.VisualBasic.Left(link, InStrRev(link, "\") - 1)

            ' The fifth argument NULL puts the result in an all_data subfolder of the source
            ' folder and skips running the macro at the end.
            If cmdArgs.Length > 4 Then
                If UCase(cmdArgs(4)) = "NULL" Then
                    If Not FSO.FolderExists(Folder1 & "\all_data") Then
                        FSO.CreateFolder(Folder1 & "\all_data")
                    End If
                    work_book2 = Folder1 & "\all_data\all.xls"
                End If
            End If
            file3 = Right(link, Len(link) - InStrRev(link, "\"))
            ' Only the text after the last dot counts, upper-cased, so "Data.Q1.xls" gives "XLS".
            ' Only files with this same extension are read later.
            extension = UCase(Right(file3, Len(file3) - InStrRev(file3, ".")))
            ' With fewer than four arguments, the sheet and area are taken from the user's live
            ' selection.
            If cmdArgs.Length < 4 Then

                '***********************************
                'Set parameters to this routine are not given, if not, next statement not executed
                '***********************************
                MsgBox("Select sheet and cell or area, then click close")
                excel.Visible = True
                excel.DisplayAlerts = False
                excel.Workbooks.Open(link)
                test = 1
                ' This polls every half second and stores the active sheet and selection bounds
                ' each time, until the chosen workbook is no longer open. The values from the last
                ' poll before closing are used, e.g. a selection of B3:D5 gives rows 3 to 5 and
                ' columns 2 to 4.
                Do While test <> 0
                    sheeta = excel.ActiveSheet.name
                    BeginRow = excel.Selection.Row
                    BeginCol = excel.Selection.Column
                    endrow = BeginRow + excel.Selection.Rows.Count - 1
                    endcolumn = BeginCol + excel.Selection.Columns.Count - 1
                    Threading.Thread.Sleep(500)
                    test = 0
                    For Each item In excel.Workbooks
                        If (item.Name = file3) Then
                            test = 1
                        End If
                    Next
                Loop
            End If

            ' The selection instance is quit before the template is filled in a new instance.
            excel.Quit()

            ' Stream 1 is standard output; the name of each file that had the sheet is printed
            ' there.
            outstream = FSO.GetStandardStream(1)
            FSO.CopyFile(StartUpPath & "qa_statistik_muster.xls", work_book2)

            '***********************************
            'Open Excel-Template and make  it invisible
            '***********************************

            excel = CreateObject("Excel.Application")
            excel.Visible = False
            excel.DisplayAlerts = False
            macroworkb = excel.Workbooks.Open(work_book2)

            '***********************************
            'Set parameters to this routine are given, if given, statement executed
            '***********************************
            If cmdArgs.Length >= 4 Then
                ' Arguments 2 and 3 are either a numeric row and column, which gives a single cell
                ' (e.g. "5","3"), or two cell addresses for the top-left and bottom-right corners
                ' (e.g. "B2","D4" gives rows 2 to 4 and columns 2 to 4).
                sheeta = cmdArgs(1)
                row = cmdArgs(2)
                column = cmdArgs(3)
                If IsNumeric(row) Then
                    ' Val reads the leading number, and Abs turns a negative into a positive
                    ' index.
                    BeginRow = Math.Abs(Val(row))
                    BeginCol = Math.Abs(Val(column))
                    endrow = BeginRow
                    endcolumn = BeginCol
                Else
                    ' Only the row and column numbers of these addresses are used, so the sheet
                    ' they resolve against does not matter.
                    BeginRow = excel.Range(row).Row
                    endrow = excel.Range(column).Row
                    BeginCol = excel.Range(row).Column
                    endcolumn = excel.Range(column).Column
                End If
            End If

            ' CM-Data gets one row for each numeric cell: the key in column 1, the file name in
            ' column 2 and the value in column 4. It is cleared first so that rows from the
            ' template do not stay.
            data = macroworkb.Sheets("CM-Data")
            ' summe is both the next output row and, at the end, the total count of values
            ' written.
            summe = 0
            data.cells.clearContents()

            folder = FSO.GetFolder(Folder1)
            For Each file In folder.Files
                link = file.name
                file3 = Microsoft.VisualBasic.Right(link, Len(link) - InStrRev(link, "\"))
                fileextension = UCase(Microsoft.VisualBasic.Right(file3, Len(file3) - InStrRev(file3, ".")))
                If fileextension = extension Then
                    link = Folder1 & "\" & link
                    work_book = Nothing
                    work_book = excel.Workbooks.Open(link)
                    sheetlist = work_book.Worksheets
                    counter = 0

                    ' The named sheet is searched for by name first, so a file without it is
                    ' closed without being read.
                    For Each sheet_check In sheetlist
                        '***********************************
                        ' Test if sheet-name exist within cm-*** excel-file
                        '***********************************
                        If (sheeta = sheet_check.name) Then
                            counter = 1
                        End If
                    Next
                    If counter = 1 Then
                        source_sheet = work_book.Sheets(sheeta)
                        ' The extension is removed, so column 2 holds names such as "Data.Q1".
                        file3 = Microsoft.VisualBasic.Left(file3, InStrRev(file3, ".") - 1)
                        For loop1 = BeginRow To endrow
                            For k1 = BeginCol To endcolumn
                                ' The key joins the sheet, row and column, e.g. "Q_4_2", so the
                                ' same cell in different files gets the same key.
                                strnummer = sheeta & "_" & loop1 & "_" & k1
                                nummer = source_sheet.cells(loop1, k1).value
                                ' Empty cells and non-numeric text are skipped and add no row.
                                If nummer <> "" Then
                                    If IsNumeric(nummer) Then
                                        summe = summe + 1
                                        data.cells(summe, 1).value = strnummer
                                        data.cells(summe, 2).value = file3
                                        ' CDbl reads the text back with the current culture, in
                                        ' which the cell's number was turned into nummer.
                                        data.cells(summe, 4).value = CDbl(nummer)
                                    End If
                                End If
                            Next k1
                        Next loop1
                        ' Errors are ignored only for printing the name and closing.
                        On Error Resume Next
                        outstream.WriteLine(file3)
                        work_book.close()
                        On Error GoTo 0
                    Else
                        '***********************************
                        ' Test if sheet-name exist within cm-*** excel-file
                        ' No, then close file
                        '***********************************

                        work_book.close()
                    End If
                End If
            Next

            work_sheet = macroworkb.Sheets
            work_sheet(1).select()
            ' Cell B1 of the first sheet receives the total number of values collected.
            work_sheet(1).cells(1, 2).value = summe
            work_sheet(1).cells(5, 3).formula = ""
            work_sheet(1).cells(5, 5).formula = ""
            work_sheet(1).cells(5, 6).formula = ""
            ' G5 shows D5 minus C5 when C5 is filled, and is blank otherwise.
            work_sheet(1).cells(5, 7).formula = "=if(c5<>"""",d5-c5,"""")"
            ' When E5, F5 and G5 are all filled, H5 shows how far D5 lies above C5+E5 or below
            ' C5+F5. For example, with C5=10, E5=2, F5=-2 and D5=13, the result is 13-2-10=1.
            ' Inside those bounds it stays blank.
            work_sheet(1).cells(5, 8).formula = "=if(and(e5<>"""",f5<>"""",g5<>""""),if(d5>c5+e5,d5-e5-c5,if(d5<c5+f5,d5-c5-f5,"""")),"""")"
            work_sheet(1).cells(5, 9).formula = ""
            work_sheet(1).cells(5, 10).formula = ""
            work_sheet(1).cells(5, 11).formula = ""
            work_sheet(1).cells(5, 12).formula = ""
            work_sheet(1).cells(5, 13).formula = ""
            work_sheet(1).cells(4, 9).formula = ""
            work_sheet(1).cells(4, 10).formula = ""
            work_sheet(1).cells(4, 11).formula = ""
            work_sheet(1).cells(4, 12).formula = ""
            work_sheet(1).cells(4, 13).formula = ""
            ' N5 is C5+E5, or P5 when E5 is empty; O5 below works the same way with F5 and Q5.
            work_sheet(1).cells(5, 14).formula = "=if(e5="""",p5,c5+e5)"
            work_sheet(1).cells(5, 15).formula = "=if(f5="""",q5,c5+f5)"
            ' These columns hide the cells in rows 4 and 5 whose formulas were just cleared.
            work_sheet(1).Columns("I:M").EntireColumn.Hidden = True
            work_sheet(1).cells(2, 1).select()
            macroworkb.save()
            macroworkb.close()
            macroworkb = Nothing
            excel = Nothing
            FSO = Nothing
            outstream = Nothing
            strMacro = ""
            ' Only the file name of the copy is kept, giving "all.xls!Makro1" for Application.Run.
            macrofile = Right(work_book2, Len(work_book2) - InStrRev(work_book2, "\", , CompareMethod.Binary))
            strMacro = "Makro1"
            strMacro = macrofile & "!" & strMacro
            startmacro = 1
            '***********************************
            'If parameter NULL is not passed, then run macro 1 because no refresh
            '***********************************
            If cmdArgs.Length > 4 Then
                If UCase(cmdArgs(4)) = "NULL" Then
                    startmacro = 0
                End If
            End If
            ' startmacro stays 1 unless the fifth argument is NULL.
            If startmacro = 1 Then
                excel = CreateObject("Excel.Application")
                excel.Visible = True
                runworkb = excel.Workbooks.Open(work_book2)
                ' The copy is saved before the macro runs, so its name and state are fixed on
                ' disk.
                runworkb.save()
                wbname = runworkb.name

                '***********************************
                'Run Marco 1
                '***********************************

                excel.run(strMacro)
                test = 1

                ' The program waits until the user closes the workbook, then quits this last
                ' instance.
                Do While test <> 0
                    Threading.Thread.Sleep(500)
                    test = 0
                    For Each item In excel.Workbooks
                        If (item.name = wbname) Then
                            test = 1
                        End If
                    Next
                Loop
                excel.Quit()
            End If
        End If
    End Sub

End Module
