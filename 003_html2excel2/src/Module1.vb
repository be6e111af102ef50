''' <summary>
''' Imports table-like HTML lines from a text file into one worksheet of an existing Excel workbook,
''' driving Excel through late-bound COM calls. Main reads the input path, workbook path and sheet
''' name (default "CM-DATA") from the command line, starts a hidden Excel, opens the workbook and
''' calls html2excel, then recalculates, saves and quits. html2excel clears the sheet's used range,
''' then reads the file line by line: a "&lt;p&gt;…&lt;/p&gt;" line fills column 1 of the next row,
''' and a "&lt;tr&gt;…&lt;/tr&gt;" line is split at "&lt;td&gt;"/"&lt;/td&gt;" into consecutive
''' columns of the next row. Each cell is decoded by html2txt and written by html_output. The
''' module-level Excel objects, sheet name, last-cell values and xl constants are shared, so Main
''' must set the constants and open the workbook before html2excel runs.
''' </summary>
Module Module1

    Private objExcel
    Private objWorkbook
    Private Tabellenblatt As String

    'Variables to hold the currently last row and Col
    Private mLastRow As Long
    Private mLastCol As Integer

    'Siehe Konstante xlConstants in Microsoft Excel
    Private xlCellTypeLastCell As Integer
    ''' <summary>
    ''' Assigned in Main before any Excel call; until then they are 0.
    ''' </summary>
    Private xlCalculationManual As Integer
    Private xlCalculationAutomatic As Integer


    'get the last used rows and columns of a certain worksheet
    Public Sub GetWorksheetAreas(ByVal msheet As String)

        'Get last Used row
        mLastRow = _
        objWorkbook.Worksheets(msheet).Cells.SpecialCells _
        (xlCellTypeLastCell).row

        'Get Last used Column
        mLastCol = _
        objWorkbook.Worksheets(msheet).Cells. _
        SpecialCells(xlCellTypeLastCell).column
    End Sub

    ' Kontrolliere ob ein bestimmtes Tabellenblatt vorhanden ist
    Public Function SheetExist(strTab As String) As Boolean

        ' Linear scan that stops at the first sheet whose name equals strTab; returns False for an
        ' empty workbook or no match.
        Dim wks
        Dim erg As Boolean = False
        For Each wks In objWorkbook.Worksheets
            If wks.Name = strTab Then
                erg = True
                Exit For
            End If
        Next
        wks = Nothing
        Return erg
    End Function

    ''' <summary>
    ''' Replacements run in sequence, each on the result of the previous one, e.g. "5&amp;deg;C
    ''' &amp;amp; 6" becomes "5°C &amp; 6"; any entity not listed is left unchanged.
    ''' </summary>
    Function html2txt(ByVal html_string As String) As String
        Dim dummy_string As String

        dummy_string = html_string

        dummy_string = Replace(dummy_string, "&nbsp;", " ")
        dummy_string = Replace(dummy_string, "&lt;", "<")
        dummy_string = Replace(dummy_string, "&gt;", ">")
        ' "&lt;", "&gt;" and "&nbsp;" are replaced before "&amp;", so "&amp;lt;" ends up as the
        ' literal text "&lt;" rather than "<".
        dummy_string = Replace(dummy_string, "&amp;", "&")
        dummy_string = Replace(dummy_string, "&quot;", """")
        dummy_string = Replace(dummy_string, "&oslash;", "ø")
        dummy_string = Replace(dummy_string, "&Oslash;", "Ø")
        dummy_string = Replace(dummy_string, "&plusmn;", "±")
        dummy_string = Replace(dummy_string, "&micro;", "µ")
        dummy_string = Replace(dummy_string, "&deg;", "°")
        dummy_string = Replace(dummy_string, "&szlig;", "ß")
        html2txt = dummy_string
    End Function

    ''' <summary>
    ''' Returns the suffix of inputstring that starts at the first match, or "" when there is none,
    ''' e.g. strstr("ab&lt;td&gt;x", "&lt;td&gt;") finds pos 3 and returns Right of 7-3+1=5 chars,
    ''' "&lt;td&gt;x".
    ''' </summary>
    Function strstr(ByVal inputstring As String, ByVal search_string As String) As String
        Dim pos As Integer
        pos = InStr(1, inputstring, search_string)
        If (pos = 0) Then
            strstr = ""
        Else
            strstr = Right$(inputstring, Len(inputstring) - pos + 1)
        End If
    End Function

    ''' <summary>
    ''' Returns characters start through ende inclusive (1-based), or "" when ende &lt; start or the
    ''' string is empty; e.g. get_str("&lt;p&gt;Hi&lt;/p&gt;", 4, 5) gives Mid(…, 4, 2) = "Hi".
    ''' </summary>
    Function get_str(ByVal zeile As String, ByVal start As Integer, ByVal ende As Integer) As String
        Dim lenstr As Integer
        lenstr = Len(zeile)
        If (ende > (start - 1) And lenstr > 0) Then
            get_str = Mid(zeile, start, ende - start + 1)
        Else
            get_str = ""
        End If
    End Function

    ''' <summary>
    ''' Numeric strings are stored as Double under "General"; other values get the text format "@"
    ''' first, so Excel keeps them as typed text instead of converting them.
    ''' </summary>
    Sub html_output(ByVal svalue, ByVal shtmlsheet, ByVal html_row, ByVal html_column)
        Dim texttoinsert As String

        texttoinsert = svalue
        ' change here, if no equal sign at beginning of numerical value
        objWorkbook.Sheets(shtmlsheet).Cells(html_row, html_column).NumberFormat = "General"
        If (IsNumeric(svalue)) Then
            objWorkbook.Sheets(shtmlsheet).Cells(html_row, html_column).Value = CDbl(svalue)
        Else
            objWorkbook.Sheets(shtmlsheet).Cells(html_row, html_column).NumberFormat = "@"
            objWorkbook.Sheets(shtmlsheet).Cells(html_row, html_column).Value = texttoinsert
        End If

    End Sub

    ''' <summary>
    ''' Returns False only when the target sheet is missing; once the file has been read it returns
    ''' True.
    ''' </summary>
    Function html2excel(ByVal inputfile As String, Optional ByVal shtmlsheet As String = "") As Boolean

        Dim result As Boolean = False

        Dim streamInput As Object
        Dim objFSO As Object
        Dim txtline As String
        Dim line_rest As String
        Dim html_text As String
        Dim row_html As String
        Dim plain_text As String
        Dim svalue As String
        Dim cell_start As String
        Dim cell_end As String
        Dim txtline_len As Integer
        Dim txtline_len2 As Integer
        Dim pos As Integer
        Dim html_row As Long
        Dim html_column As Long
        Dim headerpos1 As Integer
        Dim headerpos2 As Integer
        Dim headerpos3 As Integer
        Dim headerpos4 As Integer
        Dim headerposition As Integer
        Dim footerposition As Integer

        If Not SheetExist(Tabellenblatt) Then
            MsgBox(Tabellenblatt & " does not exist")
            Exit Function
        End If

        ' Sets mLastRow/mLastCol so the next statement clears A1 to the last used cell, removing
        ' old rows the new data would not overwrite.
        GetWorksheetAreas(shtmlsheet)

        objExcel.Range(objWorkbook.Worksheets(Tabellenblatt).Cells(1, 1), _
        objWorkbook.Worksheets(Tabellenblatt). _
        Cells(mLastRow, mLastCol)).ClearContents

        ' --- begin: import-html ---
        objFSO = CreateObject("Scripting.FileSystemObject")
        ' Mode 1 opens the file for reading only.
        streamInput = objFSO.OpenTextFile(inputfile, 1)

        line_rest = ""
        svalue = ""
        row_html = ""
        html_text = ""
        plain_text = ""
        html_row = 0
        html_column = 0
        headerposition = 0
        footerposition = 0

        result = True

        Do While Not streamInput.AtEndOfStream
            txtline = streamInput.readline()
            line_rest = txtline
            ' Tag positions are only tested for being non-zero; the cell text itself is cut at
            ' fixed offsets, so tags must start the line and close it.
            headerpos1 = InStr(1, txtline, "<p>")
            headerpos2 = InStr(1, txtline, "</p>")
            headerpos3 = InStr(1, txtline, "<tr>")
            headerpos4 = InStr(1, txtline, "</tr>")

            ' headerposition and footerposition keep their values across lines, and when one line
            ' holds both "<p>" and "<tr>" the later check, row mode 2, wins.
            If (headerpos1 <> 0) Then headerposition = 1
            If (headerpos2 <> 0) Then footerposition = 1
            If (headerpos3 <> 0) Then headerposition = 2
            If (headerpos4 <> 0) Then footerposition = 2
            If headerposition > 0 And footerposition > 0 Then

                ' A matching line read as the file's final line is not imported.
                If Not streamInput.AtEndOfStream Then
                    html_row = html_row + 1
                    line_rest = txtline
                    txtline_len = Len(line_rest)

                    If (headerposition = 1) Then
                        ' For "<p>Hi</p>" (length 9) this takes characters 4 to 5, "Hi".
                        html_text = get_str(line_rest, 4, txtline_len - 4)
                        html_column = 1
                        plain_text = html2txt(html_text)
                        html_output(plain_text, shtmlsheet, html_row, html_column)
                    End If
                    If (headerposition = 2) Then
                        ' Drops 4 leading and 5 trailing characters: "<tr><td>1</td></tr>" (length
                        ' 19) yields characters 5–14, "<td>1</td>".
                        row_html = get_str(line_rest, 5, txtline_len - 5)
                        line_rest = row_html
                        html_column = 0
                        html_text = ""
                        cell_start = row_html
                        ' Each pass consumes one "<td>…</td>" from the front of line_rest; the
                        ' loop ends when no further cell has both tags.
                        Do While cell_start <> ""
                            html_text = ""
                            cell_start = strstr(line_rest, "<td>")
                            cell_end = strstr(line_rest, "</td>")
                            If (cell_start <> "" And cell_end <> "") Then
                                txtline_len = Len(cell_end)
                                txtline_len2 = Len(line_rest)
                                ' pos is the index just before the first "</td>": for
                                ' "<td>1</td><td>22</td>" (21 chars) cell_end is 16 chars, so pos
                                ' = 5 and the text is character 5, "1".
                                pos = txtline_len2 - txtline_len
                                ' pos = 4 means "<td></td>", an empty cell that still takes a
                                ' column.
                                If (pos = 4) Then html_text = ""
                                If (pos > 4) Then
                                    html_text = get_str(line_rest, 5, pos)
                                End If
                                If (txtline_len = 5) Then
                                    line_rest = ""
                                    cell_start = ""
                                End If
                                If (txtline_len > 5) Then
                                    ' Skips the 5-character "</td>", so line_rest becomes
                                    ' "<td>22</td>" in the example above; when exactly "</td>"
                                    ' remains, the branch above ends the row instead.
                                    line_rest = get_str(cell_end, 6, txtline_len2)
                                End If
                                html_column = html_column + 1
                                plain_text = html2txt(html_text)
                                html_output(plain_text, shtmlsheet, html_row, html_column)
                            Else
                                ' A cell without "</td>" ends the row.
                                cell_start = ""
                            End If
                        Loop
                    End If
                End If
            End If
        Loop

        streamInput.Close()
        objFSO = Nothing
        result = True

        ' --- end: import-html ---

        html2excel = result
    End Function

    ''' <summary>
    ''' Returns the process exit code; arguments are input file, workbook path and an optional sheet
    ''' name.
    ''' </summary>
    Function Main(ByVal cmdArgs() As String) As Integer

        Dim cnt As Integer

        cnt = 0

        ' Must be set before html2excel, which passes xlCellTypeLastCell to SpecialCells.
        xlCellTypeLastCell = 11
        xlCalculationManual = -4135
        xlCalculationAutomatic = -4105

        Dim importfile As Object
        Dim xlfile As Object
        Dim argCount As Object

        importfile = ""
        xlfile = ""
        'Define the name of the Worksheet to be inserted
        Tabellenblatt = "CM-DATA"

        argCount = cmdArgs.Length
        ' Missing arguments leave "" for both paths; opening "" then throws and is handled by the
        ' Catch below.
        If argCount > 0 Then importfile = cmdArgs(0)
        If argCount > 1 Then xlfile = cmdArgs(1)
        If argCount > 2 Then Tabellenblatt = cmdArgs(2)

        Try

            objExcel = CreateObject("Excel.Application")

            'Verstecke die Excelsitzung im Hintergrund
            objExcel.Visible = False

            'Deaktiviere Systemmeldungen
            objExcel.DisplayAlerts = False

            objWorkbook = objExcel.Workbooks.Open(xlfile)

            'Setze die Berechnung auf Hand um die Laufzeit zu minimieren
            objExcel.Calculation = xlCalculationManual

            ' Manual calculation stays on during the bulk cell writes and is switched back to
            ' automatic only after the import.
            If Not html2excel(importfile, Tabellenblatt) Then
                MsgBox("Error Html-Conversion")
            End If

            'Setze die Berechnung auf automatisch
            objExcel.Calculation = xlCalculationAutomatic

            ' One full recalculation so the saved workbook reflects the imported values.
            objExcel.Calculate()

            ' Speichern der Arbeitsmappe unter dem Originalnamen
            objWorkbook.Save()

            'Deaktiviere Systemmeldungen
            objExcel.DisplayAlerts = False

            'Schließe die offene Arbeitsmappe
            objWorkbook.Close(False)

            'Mach Excel wieder sichtbar für den Benutzer
            objExcel.Visible = True

            'Aktiviere Systemmeldungen
            objExcel.DisplayAlerts = True

            'Beende die Excelsitzung
            objExcel.Quit()

        Catch ex As Exception
            MsgBox(ex.Message)
            cnt = 1
            ' Quits Excel so no hidden instance is left running; on this path the workbook is not
            ' saved.
            If Not IsNothing(objExcel) Then objExcel.Quit()
        End Try

        ' 1 after an exception above, else 0.
        Return cnt
    End Function
End Module
