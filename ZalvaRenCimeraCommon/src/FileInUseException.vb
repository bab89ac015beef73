''' <summary>
''' Hanldes exception raised when file (e.g. logfile) is in use by another process
''' </summary>
''' <remarks></remarks>
Public Class FileInUseException
  Inherits Exception

  ''' <summary>
  ''' This is the path that could not be opened, kept so callers can report or retry it.
  ''' </summary>
  Public FilePath As String

  Public Sub New(ByVal rstrFilePath As String)
    MyBase.New("File in use. Filepath: " & rstrFilePath)
    FilePath = rstrFilePath
  End Sub

End Class
