' Replacement for Windows' "Scripting.FileSystemObject" over System.IO, with the members the
' programs call.

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    Public Function FolderExists(path As String) As Boolean
        Return Directory.Exists(path)
    End Function

    Public Sub CreateFolder(path As String)
        Directory.CreateDirectory(path)
    End Sub

    ' Overwrites an existing destination.
    Public Sub CopyFile(source As String, destination As String)
        File.Copy(source, destination, True)
    End Sub

    Public Function GetFolder(path As String) As Folder
        Return New Folder(path)
    End Function

    ' Stream 1 is standard output.
    Public Function GetStandardStream(type As Integer) As TextWriter
        Return Console.Out
    End Function

    ' Mode 1 reads.
    Public Function OpenTextFile(path As String, mode As Integer) As TextStream
        Return New TextStream(path)
    End Function
End Class

Public Class Folder
    Private ReadOnly Path As String

    Friend Sub New(path As String)
        Me.Path = path
    End Sub

    ' Each file has its Name; in name order.
    Public ReadOnly Property Files As FileInfo()
        Get
            Return New DirectoryInfo(Path).GetFiles().OrderBy(Function(f) f.Name, StringComparer.Ordinal).ToArray()
        End Get
    End Property
End Class

Public Class TextStream
    Inherits StreamReader

    Friend Sub New(path As String)
        MyBase.New(path)
    End Sub

    Public ReadOnly Property AtEndOfStream As Boolean
        Get
            Return EndOfStream
        End Get
    End Property
End Class
