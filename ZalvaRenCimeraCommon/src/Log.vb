' Writes timestamped lines to one text file per instance. The file sits under a root directory
' taken from the "LogDirectory" app setting, plus an optional subdirectory. The constructor
' creates the directory if needed and may delete an old file. It then keeps a StreamWriter open in
' append mode until Close. Each Write stamps the line in UTC, flushes it and keeps the last 20
' lines in memory for GetRecentHistory. After Close, Write throws while logging is enabled; when
' logging is disabled, Write does nothing at all.
Imports System.Configuration

''' <summary>
''' Abstract class for Log classes or subclasses
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Log
  Private mzWriter As System.IO.StreamWriter
  Private _FilePath As String
  Private mzRecentHistory As Strings 'holds last 20 messages
  Private mblnLogEnabled As Boolean = True
  Private mblnIncludeMilliSec As Boolean = False

  Public ReadOnly Property FilePath As String
    Get
      Return _FilePath
    End Get
  End Property

  Protected Sub New(rstrSubDir As String, rstrLogFileName As String, rblnReplace As Boolean)
    Dim strLogFileDir As String

    LogEnabled = True
    strLogFileDir = GetLogFileRootDirectory() & System.IO.Path.DirectorySeparatorChar
    ' Backslashes in the subdirectory become the platform separator, so "DB1\Jobs" turns into
    ' "DB1/Jobs/" where the separator is '/'. An empty subdirectory puts the file directly in the
    ' root.
    If rstrSubDir <> "" Then strLogFileDir &= rstrSubDir.Replace("\"c, System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
    _FilePath = strLogFileDir & rstrLogFileName & ".txt"

    'If Log Directory doesn't exist, create it
    If Not System.IO.Directory.Exists(strLogFileDir) Then
      System.IO.Directory.CreateDirectory(strLogFileDir)
    End If

    'Create log history storage
    mzRecentHistory = New Strings

    ' Deleting first makes the AppendText call below start an empty file; without replace, new
    ' lines go after the old content.
    If rblnReplace Then
      If System.IO.File.Exists(FilePath) Then
        System.IO.File.Delete(FilePath)
      End If
    End If

    'Open log file
    Try
      mzWriter = System.IO.File.AppendText(FilePath)
    Catch ex As System.IO.IOException
      ' A sharing violation is recognised only by its message text and turned into
      ' FileInUseException; any other IOException is rethrown unchanged.
      If ex.Message.ToUpper.IndexOf("BEING USED BY ANOTHER PROCESS", StringComparison.OrdinalIgnoreCase) >= 0 Then
        Throw New FileInUseException(FilePath)
      End If
      Throw
    End Try
  End Sub

  Public Sub Write(ByVal rstrMessage As String)
    If LogEnabled Then
      If mzWriter Is Nothing Then
        Throw New System.IO.IOException("Attempted to write to closed log")
      End If
      Dim dteNow As Date
      dteNow = Now
      Dim strMillisec As String = ""
      If IncludeMilliSec Then
        ' Milliseconds are padded to three digits, so 7 ms gives ".007".
        strMillisec = "." & dteNow.Millisecond.ToString.PadLeft(3, "0"c)
      End If

      Dim strMsg As String = New CimeraDateTime(dteNow, CimeraDateTime.TimeZoneMode.eUTC).ToString & strMillisec & " - " & rstrMessage
      mzWriter.WriteLine(strMsg)
      mzRecentHistory.Add(strMsg)
      ' Drops the oldest entries so the history never holds more than 20 lines.
      While mzRecentHistory.Count > 20
        mzRecentHistory.RemoveAt(0)
      End While
      ' Flushing on every message puts each line in the file before Write returns, even though the
      ' writer stays open.
      mzWriter.Flush()
    End If
  End Sub

  Public Sub Write(ByVal rzError As CimeraError)
    ' Diagnostics are added on a following line only when they are non-empty.
    If rzError.Diagnostics = "" Then
      Write(rzError.ToString)
    Else
      Write(rzError.ToString & vbCrLf & rzError.Diagnostics)
    End If
  End Sub

  Public Sub Write(ByVal rzErrInfo As ErrorInfo)
    Dim e As CimeraError
    For Each e In rzErrInfo.Errors
      Write(e)
    Next
  End Sub

  Public Function GetRecentHistory() As String
    Return mzRecentHistory.ToStringCRLF
  End Function

  Public Property LogEnabled() As Boolean
    Get
      Return mblnLogEnabled
    End Get
    Set(ByVal value As Boolean)
      mblnLogEnabled = value
    End Set
  End Property

  Public Property IncludeMilliSec() As Boolean
    Get
      Return mblnIncludeMilliSec
    End Get
    Set(ByVal value As Boolean)
      mblnIncludeMilliSec = value
    End Set
  End Property

  Public Sub Close()
    If mzWriter IsNot Nothing Then mzWriter.Close()
    mzWriter = Nothing
  End Sub

  ''' <summary>
  ''' Return the path where log file is stored (without filename)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property LogFileDirectory() As String
    Get
      Return System.IO.Path.GetDirectoryName(Me.FilePath)
    End Get
  End Property

  ''' <summary>
  ''' Return the full path of the log file (including filename)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property LogFile() As String
    Get
      Return Me.FilePath
    End Get
  End Property

  Protected Shared Function GetLogFileRootDirectory() As String
    Dim strRootDir As String = ConfigurationManager.AppSettings("LogDirectory")

    If strRootDir = "" Then
      ' The fallback joins its parts with a literal backslash rather than the platform separator.
      strRootDir = System.IO.Directory.GetCurrentDirectory & "\Logs\" & "Cimera"
    End If

    Return strRootDir
  End Function



End Class
