''' <summary>
''' Handles the logging of information to a logfile within $System-Properties\LogDirectory
''' </summary>
''' <remarks></remarks>
Public Class DatabaseLog
  Inherits Log

  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="rstrName">Name of Log file</param>
  ''' <param name="rblnReplace">Should previous log (if present) be overridden</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal rstrDBID As String, ByVal rstrName As String, ByVal rblnReplace As Boolean)
    ' The DBID becomes the sub-directory, so the file lands at root\DBID\name.txt, which is the
    ' folder GetLogDir returns.
    MyBase.New(rstrDBID, rstrName, rblnReplace)
  End Sub

  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="rstrDBID">The Database ID (for the sub-directory to save the log file to)</param>
  ''' <param name="rstrSubDir">An arbitrary sub-directory (from within the rootlog $system-properties\logdirectory\DBID\</param>
  ''' <param name="rstrName">Name of Log file</param>
  ''' <param name="rblnReplace">Should previous log (if present) be overridden</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal rstrDBID As String, ByVal rstrSubDir As String, ByVal rstrName As String, ByVal rblnReplace As Boolean)
    ' Here the DBID and the sub-directory are nested. For example, DBID "DB1" with sub-directory
    ' "Jobs" gives root\DB1\Jobs\name.txt.
    MyBase.New(rstrDBID & "\" & rstrSubDir, rstrName, rblnReplace)
  End Sub

  ''' <summary>
  ''' Returns the log directory of the given database
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Function GetLogDir(ByVal rstrDBID As String) As String
    ' This is the same folder the three-argument constructor writes to. Logs created with a
    ' sub-directory sit one level below it.
    Return GetLogFileRootDirectory() & System.IO.Path.DirectorySeparatorChar & rstrDBID
  End Function

End Class
