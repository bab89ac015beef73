Imports System.IO

Public Class FileAlreadyExistsException
    Inherits IOException

    Public Sub New(ByVal rstrFilePath As String)
        ' The message is the fixed text followed by the given path, so callers can tell which file
        ' clashed.
        MyBase.New("File already exists. Path: " & rstrFilePath)
    End Sub

End Class
