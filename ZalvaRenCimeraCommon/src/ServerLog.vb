''' <summary>
''' Handles the logging of information to a logfile within $System-Properties\LogDirectory
''' </summary>
''' <remarks></remarks>
Public Class ServerLog
  Inherits ZalvaRen.Cimera.Common.Log


  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="rstrName">Name of Log file</param>
  ''' <param name="rblnReplace">Should previous log (if present) be overridden</param>
  ''' <remarks></remarks>
  Public Sub New(rstrName As String, rblnReplace As Boolean)
    ' An empty sub-directory writes the file straight into the root log directory.
    Me.New("", rstrName, rblnReplace)
  End Sub

  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="rstrName">Name of Log file</param>
  ''' <param name="rblnReplace">Should previous log (if present) be overridden</param>
  ''' <remarks></remarks>
  Public Sub New(rstrSubDir As String, rstrName As String, rblnReplace As Boolean)
    MyBase.New(rstrSubDir, rstrName, rblnReplace)
  End Sub

  ''' <summary>
  ''' Returns the root log directory
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Function GetLogDir() As String
    ' This returns the root only. Logs created with a sub-directory are below it.
    Return Log.GetLogFileRootDirectory()
  End Function

End Class
