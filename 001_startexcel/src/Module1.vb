' Opens an Excel workbook through late-bound COM automation, optionally runs a named macro in it,
' then polls until Excel has no workbooks open and quits Excel. With no arguments, Excel's own
' file dialog supplies the path. Otherwise the first argument is the path and the second is the
' macro name. Any exception is swallowed.
Imports System.Threading

Module Module1

    Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Integer

    Function Main(ByVal cmdArgs() As String) As Integer
        Dim anzArgs As Integer
        Dim strFP As String
        Dim sFilename As String
        Dim FileStillRunning As Integer
        Dim excelWB
        Dim excelWB_name
        Dim sStartmacro As String
        Dim objExcel
        Try

            ' how many arguments are given?
            anzArgs = cmdArgs.Length
            sStartmacro = ""
            ' open file
            strFP = ""
            objExcel = Nothing

            If anzArgs = 0 Then
                ' no arguments at all
                objExcel = CreateObject("Excel.Application")
                strFP = objExcel.GetOpenFilename("Excel-Files 97-2003 (*.xls), *.xls,Excel-Files (*.xlsx),*.xlsx,All-Files (*.*),*.*")
                objExcel.Visible = True
                ' found file
                If My.Computer.FileSystem.FileExists(strFP) Then
                    ' Forces the open branch below to run. Because cmdArgs stays empty, strFP
                    ' keeps the dialog's path. If that path doesn't exist, the visible Excel
                    ' instance is left running and nothing else happens.
                    anzArgs = 1
                End If
            End If

            If anzArgs > 0 Then
                If cmdArgs.Length > 0 Then
                    ' first parameter is filename
                    strFP = cmdArgs(0)
                End If
                ' does excel-file exist ?
                If My.Computer.FileSystem.FileExists(strFP) Then
                    ' abstrahieren filename
                    sFilename = Right(strFP, Len(strFP) - InStrRev(strFP, "\"))

                    If anzArgs > 1 Then
                        ' 2nd parameter is macroname
                        sStartmacro = cmdArgs(1)
                    End If

                    ' excel-app create
                    If IsNothing(objExcel) = True Then
                        ' Reuses the instance from the dialog case when one exists.
                        objExcel = CreateObject("Excel.Application")
                    End If

                    ' make app visible
                    objExcel.Visible = True
                    ' Suppresses Excel prompts, so the save and Quit calls below don't stop to
                    ' ask.
                    objExcel.DisplayAlerts = False

                    ' open file
                    excelWB = objExcel.Workbooks.Open(strFP)
                    excelWB.save()

                    SetForegroundWindow(objExcel.ActiveWorkbook.Application.hWnd)

                    ' run macro
                    If anzArgs > 1 Then
                        objExcel.run(sStartmacro)
                    End If

                    FileStillRunning = 1
                    ' Checks every 500 ms and repeats as long as the Workbooks collection has at
                    ' least one entry.
                    Do While FileStillRunning <> 0
                        Thread.Sleep(500)
                        FileStillRunning = 0
                        For Each excelWB_name In objExcel.Workbooks
                            If IsNothing(excelWB) = False Then
                                FileStillRunning = 1
                            End If
                        Next
                    Loop

                    objExcel.Quit()

                End If
                objExcel = Nothing
            End If

        Catch ex As Exception 'generic catch
        End Try

        ' Returns 0 in every case, including after a caught exception.
        Return (0)

    End Function
 End Module
