Imports System.IO
Imports System.ServiceModel
Imports System.Xml
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' Starts the real server program (mono ZalvaRen.Cimera.Server.exe, MONO_IOMAP=all) in a fresh
''' temporary copy of its build output, with a fresh database made from Database/CimeraMain.sql
''' and a free port, and stops it by closing its standard input. Use it as IClassFixture(Of
''' ServerFixture) for a server of the test class's own, or through the collection "Server" for
''' the shared one. A fixture that needs other settings inherits this class and passes the
''' CimeraDB.Config attributes and appSettings it changes to the protected constructor, and
''' what it does in the prepared folder before the server starts.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly BaseAddress As String
    Public ReadOnly DBID As String
    Private mzProcess As Process
    Private ReadOnly mzOutput As New Text.StringBuilder

    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Protected Sub New(ByVal rzDatabaseAttributes As IDictionary(Of String, String), ByVal rzAppSettings As IDictionary(Of String, String), Optional ByVal rintSmtpPort As Integer = 0, Optional ByVal rzBeforeStart As Action(Of ServerFixture) = Nothing)
        ' The test assembly is in tests/bin/<Configuration>/net48; the server's output is in the same place under ZalvaRenCimeraServer/src.
        Dim zTestDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim strBuildDir As String = Path.Combine(zTestDir.Parent.Parent.Parent.Parent.FullName, "ZalvaRenCimeraServer", "src", "bin", zTestDir.Parent.Name, "net48")
        Folder = Path.Combine(Path.GetTempPath(), "cimera-" & Guid.NewGuid().ToString("N"))
        For Each strFile As String In Directory.GetFiles(strBuildDir, "*", SearchOption.AllDirectories)
            Dim strTarget As String = Folder & strFile.Substring(strBuildDir.Length)
            ' A database or logs left by a server started by hand in the build folder stay there.
            If strTarget.Substring(Folder.Length + 1).StartsWith("Cimera.db") OrElse strTarget.Substring(Folder.Length + 1).StartsWith("Logs") Then Continue For
            Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
            File.Copy(strFile, strTarget)
        Next
        Run("sqlite3", "Cimera.db "".read Database/CimeraMain.sql""")

        Dim zDbConfig As New XmlDocument
        zDbConfig.Load(Path.Combine(Folder, "CimeraDB.Config"))
        Dim zDatabase As XmlElement = zDbConfig.SelectSingleNode("/Databases/Database")
        DBID = zDatabase.GetAttribute("ID")
        If rzDatabaseAttributes IsNot Nothing Then
            For Each zPair In rzDatabaseAttributes
                zDatabase.SetAttribute(zPair.Key, zPair.Value)
            Next
            zDbConfig.Save(Path.Combine(Folder, "CimeraDB.Config"))
        End If

        Dim intPort As Integer = SmtpReceiver.FreePort()
        BaseAddress = "http://127.0.0.1:" & intPort & "/"
        Dim zSettings As New Dictionary(Of String, String) From {{"ServerPort", intPort.ToString()}}
        If rzAppSettings IsNot Nothing Then
            For Each zPair In rzAppSettings
                zSettings(zPair.Key) = zPair.Value
            Next
        End If
        Dim zExeConfig As New XmlDocument
        zExeConfig.Load(Path.Combine(Folder, "ZalvaRen.Cimera.Server.exe.config"))
        Dim zAppSettings As XmlNode = zExeConfig.SelectSingleNode("/configuration/appSettings")
        For Each zPair In zSettings
            Dim zAdd As XmlElement = zAppSettings.SelectSingleNode("add[@key='" & zPair.Key & "']")
            If zAdd Is Nothing Then
                zAdd = zExeConfig.CreateElement("add")
                zAdd.SetAttribute("key", zPair.Key)
                zAppSettings.AppendChild(zAdd)
            End If
            zAdd.SetAttribute("value", zPair.Value)
        Next
        ' The port of the SMTP server the program mails to (system.net/mailSettings), when given.
        If rintSmtpPort > 0 Then CType(zExeConfig.SelectSingleNode("/configuration/system.net/mailSettings/smtp/network"), XmlElement).SetAttribute("port", rintSmtpPort.ToString())
        zExeConfig.Save(Path.Combine(Folder, "ZalvaRen.Cimera.Server.exe.config"))
        If rzBeforeStart IsNot Nothing Then rzBeforeStart(Me)
        Start()
    End Sub

    ''' <summary>Starts the program in the folder (again, after StopServer) and waits for its ready line.</summary>
    Public Sub Start()
        Dim zReady As New Threading.ManualResetEvent(False)
        mzProcess = New Process
        mzProcess.StartInfo = NewStartInfo("mono", "ZalvaRen.Cimera.Server.exe")
        mzProcess.StartInfo.RedirectStandardInput = True
        AddHandler mzProcess.OutputDataReceived, Sub(s, e)
                                                      If e.Data Is Nothing Then Return
                                                      SyncLock mzOutput
                                                          mzOutput.AppendLine(e.Data)
                                                      End SyncLock
                                                      If e.Data.StartsWith("Cimera server ready at") Then zReady.Set()
                                                  End Sub
        AddHandler mzProcess.ErrorDataReceived, Sub(s, e)
                                                     SyncLock mzOutput
                                                         mzOutput.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        mzProcess.Start()
        mzProcess.BeginOutputReadLine()
        mzProcess.BeginErrorReadLine()
        While Not zReady.WaitOne(100)
            If mzProcess.HasExited OrElse (Date.Now - mzProcess.StartTime).TotalSeconds > 120 Then
                If Not mzProcess.HasExited Then mzProcess.Kill()
                mzProcess.WaitForExit()
                Dispose()
                Throw New InvalidOperationException("The server did not get ready:" & vbLf & Output)
            End If
        End While
    End Sub

    ''' <summary>What the server has written to standard output and error so far.</summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock mzOutput
                Return mzOutput.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>A session logged on with a password (the administrator by default); fails with the server's errors.</summary>
    Public Function Logon(Optional ByVal rstrUserid As String = "ADMIN", Optional ByVal rstrPassword As String = "cimera") As Session
        Dim zErr As New ErrorInfo
        Dim zSession As New Session(BaseAddress, DBID, rstrUserid, rstrPassword, zErr)
        If zErr.RC > 4 Then Throw New InvalidOperationException("Logon of " & rstrUserid & " failed: " & zErr.ToString())
        Return zSession
    End Function

    ''' <summary>The security token a call on the session's behalf carries.</summary>
    Public Shared Function Token(ByVal rzSession As Session) As SecurityToken
        Return New SecurityToken(SessionField(rzSession, "mstrSessionID"), SessionKey(rzSession))
    End Function

    ''' <summary>The session key, which passwords sent to the server are encrypted with.</summary>
    Public Shared Function SessionKey(ByVal rzSession As Session) As String
        Return SessionField(rzSession, "mstrSessionKey")
    End Function

    Private Shared Function SessionField(ByVal rzSession As Session, ByVal rstrName As String) As String
        Return CStr(GetType(Session).GetField(rstrName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(rzSession))
    End Function

    ''' <summary>A WCF channel to one of the server's services, e.g. Channel(Of IUpdateServer)("UpdateServer").</summary>
    Public Function Channel(Of T)(ByVal rstrServiceName As String, Optional ByVal reTransferMode As TransferMode = TransferMode.Buffered) As T
        Dim zBinding As New BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue,
            .ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max, .SendTimeout = TimeSpan.FromMinutes(10), .TransferMode = reTransferMode}
        Return New ChannelFactory(Of T)(zBinding, New EndpointAddress(BaseAddress & rstrServiceName)).CreateChannel()
    End Function

    ''' <summary>Ends the server's standard input and waits for the program to stop; returns its exit code.</summary>
    Public Function StopServer() As Integer
        If Not mzProcess.HasExited Then
            mzProcess.StandardInput.Close()
            If Not mzProcess.WaitForExit(120000) Then mzProcess.Kill()
        End If
        mzProcess.WaitForExit()
        Return mzProcess.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServer()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Function NewStartInfo(ByVal rstrProgram As String, ByVal rstrArguments As String) As ProcessStartInfo
        Dim zInfo As New ProcessStartInfo(rstrProgram, rstrArguments) With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        zInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Return zInfo
    End Function

    Private Sub Run(ByVal rstrProgram As String, ByVal rstrArguments As String)
        Using zProcess As Process = Process.Start(NewStartInfo(rstrProgram, rstrArguments))
            Dim strOutput As String = zProcess.StandardOutput.ReadToEnd() & zProcess.StandardError.ReadToEnd()
            zProcess.WaitForExit()
            If zProcess.ExitCode <> 0 Then Throw New InvalidOperationException(rstrProgram & " " & rstrArguments & " failed: " & strOutput)
        End Using
    End Sub

End Class

''' <summary>The one server that the test classes of the collection "Server" share.</summary>
<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
