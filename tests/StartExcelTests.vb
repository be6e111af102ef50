''' <summary>
''' Runs 001_startexcel on a workbook dated 2000 and checks, through a later write time, that it was
''' opened and saved, that the named macro is reported, and when the program waits for the user.
''' </summary>
Public Class StartExcelTests
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Book As String = Folder & "/book.xlsx"

    Public Sub New()
        MakeWorkbook(Book, "Sheet1!A1=1")
        File.SetLastWriteTime(Book, New Date(2000, 1, 1))
    End Sub

    <Fact>
    Public Sub RunsMacroAndWaitsUntilTheWorkbookIsClosed()
        Dim running = Start("001_startexcel", Folder, vbLf, Win(Book), "Auto_Open")
        ' After the empty line the program must still be waiting, until the typed close of
        ' book.xlsx.
        Assert.False(running.WaitForExit(3000))
        running.StandardInput.WriteLine("close book.xlsx")
        Assert.True(running.WaitForExit(10000))
        Assert.Equal(0, running.ExitCode)
        Assert.Contains("run macro Auto_Open", running.StandardError.ReadToEnd())
        Assert.True(File.GetLastWriteTime(Book).Year > 2000)
    End Sub

    <Fact>
    Public Sub BareStartOpensTheWorkbookChosenInTheDialog()
        Dim running = Start("001_startexcel", Folder, Win(Book) & vbLf)
        ' Closing input gives the stub end of input, which closes every workbook.
        running.StandardInput.Close()
        Assert.True(running.WaitForExit(30000))
        Assert.Equal(0, running.ExitCode)
        Assert.True(File.GetLastWriteTime(Book).Year > 2000)
    End Sub

    <Fact>
    Public Sub MissingWorkbookEndsWithoutWaiting()
        Dim running = Start("001_startexcel", Folder, "", Win(Folder & "/none.xlsx"))
        Assert.True(running.WaitForExit(30000))
        Assert.Equal(0, running.ExitCode)
        Assert.Equal("", running.StandardError.ReadToEnd())
    End Sub
End Class
