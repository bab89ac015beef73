Imports System.Configuration
Imports System.ServiceModel
Imports System.Threading
Imports ZalvaRen.Cimera.Common

''' <summary>
''' ServerMain: the start of the Cimera server program. It runs in its own folder, where it reads
''' CimeraDB.Config and ZalvaRen.Cimera.Server.exe.config. It starts one UpdateServer, then the
''' indexing and reporting managers through IndexingServer and ReportingServer given that same
''' UpdateServer, and hosts every service over WCF (BasicHttpBinding) on 127.0.0.1 at the port of
''' the appSetting ServerPort (8731 when absent), as http://127.0.0.1:port/ServiceClassName. It
''' stops everything when standard input ends or on Ctrl+C.
''' </summary>
Module ServerMain

    Private ReadOnly mzStopRequested As New ManualResetEvent(False)

    Function Main() As Integer
        Dim zErr As New ErrorInfo
        Dim zHosts As New List(Of ServiceHost)
        Dim zUpdateServer As UpdateServer = Nothing
        Dim zIndexingServer As IndexingServer = Nothing
        Dim zReportingServer As ReportingServer = Nothing
        Dim intRC As Integer

        Try
            ' CimeraDB.Config, the logs and the relative paths in CimeraDB.Config are taken from
            ' the program's folder.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory

            ' Not in local mode and without Windows authentication: no Windows identity reaches
            ' the server here, so users log on with their password.
            zUpdateServer = New UpdateServer(False, False)
            intRC = zUpdateServer.Start(zErr)
            If intRC <= 4 Then
                zIndexingServer = New IndexingServer(zUpdateServer)
                intRC = zIndexingServer.Start(zErr)
            End If
            If intRC <= 4 Then
                zReportingServer = New ReportingServer(zUpdateServer)
                intRC = zReportingServer.Start(zErr)
            End If

            If intRC <= 4 Then
                Dim strPort As String = ConfigurationManager.AppSettings("ServerPort")
                If Not IsNumeric(strPort) Then strPort = "8731"
                Dim strBaseAddress As String = "http://127.0.0.1:" & CInt(strPort) & "/"

                zHosts.Add(OpenHost(New ServiceHost(zUpdateServer), GetType(IUpdateServer), strBaseAddress, TransferMode.Buffered))
                zHosts.Add(OpenHost(New ServiceHost(GetType(QueryServer)), GetType(IQueryServer), strBaseAddress, TransferMode.Buffered))
                zHosts.Add(OpenHost(New ServiceHost(GetType(IndexQueryServer)), GetType(IIndexQueryServer), strBaseAddress, TransferMode.Buffered))
                zHosts.Add(OpenHost(New ServiceHost(zIndexingServer), GetType(IIndexingServer), strBaseAddress, TransferMode.Buffered))
                zHosts.Add(OpenHost(New ServiceHost(zReportingServer), GetType(IReportingServer), strBaseAddress, TransferMode.Buffered))
                zHosts.Add(OpenHost(New ServiceHost(GetType(FileDownloadServer)), GetType(IDownloadFiles), strBaseAddress, TransferMode.Streamed))
                zHosts.Add(OpenHost(New ServiceHost(GetType(FileUploadServer)), GetType(IUploadFiles), strBaseAddress, TransferMode.Streamed))

                ' Stop on Ctrl+C or at the end of standard input, whichever comes first.
                AddHandler Console.CancelKeyPress, AddressOf OnCancelKeyPress
                Dim zInputThread As New Thread(AddressOf WaitForEndOfInput)
                zInputThread.IsBackground = True
                zInputThread.Start()

                ' Warnings, such as a database that did not start, are shown before the ready line.
                If zErr.RC >= 4 Then Console.Error.WriteLine(zErr.ToString())
                Console.WriteLine("Cimera server ready at " & strBaseAddress)
                mzStopRequested.WaitOne()
            End If

        Catch ex As Exception
            zErr.AddError(CimeraServerError.CIS001(ex))
        End Try

        ' Close the hosts first, then stop the servers in the reverse order of their start.
        For Each zHost As ServiceHost In zHosts
            Try
                zHost.Close(TimeSpan.FromSeconds(30))
            Catch ex As Exception
                zHost.Abort()
            End Try
        Next
        If zReportingServer IsNot Nothing Then zReportingServer.Stop(zErr)
        If zIndexingServer IsNot Nothing Then zIndexingServer.Stop(zErr)
        If zUpdateServer IsNot Nothing AndAlso zUpdateServer.GetStatus() = CimeraStatus.DBStatus.Running Then zUpdateServer.Stop(zErr)

        If zErr.RC > 4 Then Console.Error.WriteLine(zErr.ToString())
        ' A database left paused is not stopped (UpdateServer.Stop stops the running ones), and the
        ' foreground thread of its scheduler would keep the process alive: end it here.
        Environment.Exit(If(zErr.RC > 4, 1, 0))
        Return 0
    End Function

    ''' <summary>
    ''' Adds the service's endpoint at the base address plus the service class name, with a
    ''' BasicHttpBinding that takes large messages and long calls, and ServerThrottling's
    ''' behaviour, and opens the host.
    ''' </summary>
    Private Function OpenHost(ByVal rzHost As ServiceHost, ByVal rzContract As Type, ByVal rstrBaseAddress As String, ByVal reTransferMode As TransferMode) As ServiceHost
        Dim zBinding As New BasicHttpBinding
        zBinding.MaxReceivedMessageSize = Integer.MaxValue
        zBinding.MaxBufferSize = Integer.MaxValue
        zBinding.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max
        zBinding.OpenTimeout = TimeSpan.FromMinutes(10)
        zBinding.CloseTimeout = TimeSpan.FromMinutes(10)
        zBinding.SendTimeout = TimeSpan.FromMinutes(10)
        zBinding.ReceiveTimeout = TimeSpan.FromMinutes(10)
        zBinding.TransferMode = reTransferMode

        Dim strServiceName As String = rzHost.Description.ServiceType.Name
        rzHost.AddServiceEndpoint(rzContract, zBinding, rstrBaseAddress & strServiceName)
        rzHost.Description.Behaviors.Add(ServerThrottling.GetServiceThrottlingBehaviour(strServiceName))
        rzHost.Open()
        Return rzHost
    End Function

    Private Sub OnCancelKeyPress(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)
        ' The process goes on, so that Main stops everything cleanly.
        e.Cancel = True
        mzStopRequested.Set()
    End Sub

    Private Sub WaitForEndOfInput()
        While Console.In.ReadLine() IsNot Nothing
        End While
        mzStopRequested.Set()
    End Sub

End Module
