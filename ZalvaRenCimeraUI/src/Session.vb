Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports System.IO
Imports System.ServiceModel
Imports System.Security.Cryptography

''' <summary>
''' A client's logged-on session with one Cimera database on a running server. The services are
''' reached through WCF channels under one base address: UpdateServer, QueryServer,
''' FileDownloadServer and FileUploadServer (BasicHttpBinding, the file services streamed).
''' Every call hands the server a new ErrorInfo and adds what comes back to the caller's rzErr.
''' Status arguments go as Nothing: the server makes its own, and a blank CimeraStatus (no schema
''' level) cannot be deserialized.
''' </summary>
Public Class Session

#Region "Properties"
    Private mstrSessionID As String
    Private mstrSessionKey As String
    Private mzCimeraDb As CimeraDb
    Private mzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes

    Private mzUpdateServer As IUpdateServer
    Private mzQueryServer As IQueryServer
    Private mzDownloadFiles As IDownloadFiles
    Private mzUploadFiles As IUploadFiles

    ''' <summary>
    ''' The database as the server returned it at logon, with its update credentials blanked.
    ''' </summary>
    Public ReadOnly Property CimeraDb() As CimeraDb
        Get
            Return mzCimeraDb
        End Get
    End Property
#End Region

#Region "Logon"
    ''' <summary>
    ''' Logs on with a password, for example New Session("http://127.0.0.1:8080/Cimera", "DB1",
    ''' "admin", "secret", lzErr). The server sends "user object ID|session key" encrypted with
    ''' the key made from the user's password; the client sends back the user object ID
    ''' encrypted with the session key. A return code above 4 in rzErr means no session.
    ''' </summary>
    Public Sub New(ByVal rstrBaseAddress As String, ByVal rstrDBID As String, ByVal rstrUserid As String, ByVal rstrPassword As String, ByRef rzErr As ErrorInfo)
        Dim lstrEncryptedSessionKey As String = ""
        Dim lstrUserObjIDAndSessionKey As String
        Dim lstrUserObjID As String
        Dim lzUser As User = Nothing
        Dim lzMemberPrivileges As MemberPrivileges = Nothing
        Dim lzErr As ErrorInfo
        Dim lintRC As Integer

        mzUpdateServer = New ChannelFactory(Of IUpdateServer)(NewBinding(TransferMode.Buffered), New EndpointAddress(rstrBaseAddress.TrimEnd("/"c) & "/UpdateServer")).CreateChannel()
        mzQueryServer = New ChannelFactory(Of IQueryServer)(NewBinding(TransferMode.Buffered), New EndpointAddress(rstrBaseAddress.TrimEnd("/"c) & "/QueryServer")).CreateChannel()
        mzDownloadFiles = New ChannelFactory(Of IDownloadFiles)(NewBinding(TransferMode.Streamed), New EndpointAddress(rstrBaseAddress.TrimEnd("/"c) & "/FileDownloadServer")).CreateChannel()
        mzUploadFiles = New ChannelFactory(Of IUploadFiles)(NewBinding(TransferMode.Streamed), New EndpointAddress(rstrBaseAddress.TrimEnd("/"c) & "/FileUploadServer")).CreateChannel()

        Try
            lzErr = New ErrorInfo
            mstrSessionID = ""
            lintRC = mzUpdateServer.Security_RequestLogon(rstrDBID, rstrUserid, mstrSessionID, lstrEncryptedSessionKey, lzErr)
            rzErr.AddError(lzErr)
            If lintRC > 4 Then
                Return

            End If

            ' A wrong password gives a key that cannot decrypt, which throws CryptographicException.
            lstrUserObjIDAndSessionKey = SecurityServices.Decrypt(lstrEncryptedSessionKey, SecurityServices.GetKeyFromPassword(rstrPassword))
            lstrUserObjID = lstrUserObjIDAndSessionKey.Substring(0, lstrUserObjIDAndSessionKey.IndexOf("|"c))
            mstrSessionKey = lstrUserObjIDAndSessionKey.Substring(lstrUserObjID.Length + 1)

            lzErr = New ErrorInfo
            lintRC = mzUpdateServer.Security_AuthenticateLogon(rstrDBID, mstrSessionID, SecurityServices.Encrypt(lstrUserObjID, mstrSessionKey), mzCimeraDb, lzUser, lzMemberPrivileges, mzReadPermittedBucketsAndItemTypes, Nothing, lzErr)
            rzErr.AddError(lzErr)
            ' A key the server does not accept comes back as 12 with no message.
            If lintRC > 4 AndAlso lzErr.RC <= 4 Then
                rzErr.AddError(CimeraUiError.CIU041())

            End If

        Catch loError As CryptographicException
            rzErr.AddError(CimeraUiError.CIU041())

        Catch loError As Exception
            rzErr.AddError(CimeraUiError.CIU120("Update Server", loError))

        End Try

    End Sub

    ''' <summary>
    ''' Large messages and reader quotas at their maximum, long timeouts.
    ''' </summary>
    Private Shared Function NewBinding(ByVal reTransferMode As TransferMode) As BasicHttpBinding
        Dim lzBinding As New BasicHttpBinding

        lzBinding.MaxReceivedMessageSize = Integer.MaxValue
        lzBinding.MaxBufferSize = Integer.MaxValue
        lzBinding.ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max
        lzBinding.SendTimeout = TimeSpan.FromMinutes(10)
        lzBinding.ReceiveTimeout = TimeSpan.FromMinutes(10)
        lzBinding.TransferMode = reTransferMode

        Return lzBinding

    End Function
#End Region

#Region "Cache"
    ''' <summary>
    ''' The server sends a keyed CacheObjectCollection; the caller gets the same objects, in the
    ''' same order, as CacheObjects.
    ''' </summary>
    Public Function GetEntireCache(ByVal rstrDBID As String, ByRef rzCacheObjects As CacheObjects, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer
        Dim lzCacheObjectCollection As CacheObjectCollection = Nothing
        Dim lzErr As New ErrorInfo
        Dim lintRC As Integer
        Dim lintCount As Integer

        Try
            lintRC = mzUpdateServer.GetEntireCache(rstrDBID, lzCacheObjectCollection, rintCacheLevel, lzErr)
            rzErr.AddError(lzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            rzCacheObjects = New CacheObjects
            For lintCount = 1 To lzCacheObjectCollection.Count
                rzCacheObjects.Add(lzCacheObjectCollection.GetCacheObject(lintCount))
            Next

            Return lintRC

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU120("Update Server", loError))

        End Try

    End Function

    ''' <summary>
    ''' rintCacheLevel goes in as the caller's level and comes back as the server's.
    ''' </summary>
    Public Function GetCacheUpdates(ByVal rstrDBID As String, ByRef rzCacheObjects As CacheObjects, ByRef rstrDeletedObjIDs As String, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer
        Dim lzErr As New ErrorInfo
        Dim lintRC As Integer

        Try
            lintRC = mzUpdateServer.GetCacheUpdates(rstrDBID, rzCacheObjects, rstrDeletedObjIDs, rintCacheLevel, lzErr)
            rzErr.AddError(lzErr)
            Return lintRC

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU120("Update Server", loError))

        End Try

    End Function
#End Region

#Region "Query"
    ''' <summary>
    ''' Runs one query on the Query Server. rzResults gets the matching objects, rzObjectBucket
    ''' the associated objects the server collected for them.
    ''' </summary>
    Public Function Query(ByVal rzQuery As CIQuery, ByRef rzResults As LiveObjects, ByRef rzObjectBucket As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
        Dim lzServerRequests As New ServerRequests
        Dim lzErr As New ErrorInfo
        Dim lintRC As Integer

        Try
            lzServerRequests.Add(New ServerRequest_Query(rzQuery, Nothing))
            lintRC = mzQueryServer.ProcessRequests(New SecurityToken(mstrSessionID, mstrSessionKey), mzCimeraDb, lzServerRequests, mzReadPermittedBucketsAndItemTypes, rzObjectBucket, Nothing, lzErr)
            rzErr.AddError(lzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            rzResults = CType(lzServerRequests.List(0), ServerRequest_Query).Results
            Return lintRC

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU120("Query Server", loError))

        End Try

    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' Copies a server file to rstrLocalFilePath, overwriting it. rstrFileName only names the
    ''' file in a message: a file missing on the server is CIU320.
    ''' </summary>
    Public Function DownloadFile(ByVal rstrFileName As String, ByVal rstrServerFilePath As String, ByVal rstrLocalFilePath As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lzRequest As New DownloadRequest
        Dim lzRemoteFile As RemoteFile

        Try
            lzRequest.FilePath = rstrServerFilePath
            lzRemoteFile = mzDownloadFiles.DownloadFile(lzRequest)
            Using lzFileStream As New FileStream(rstrLocalFilePath, FileMode.Create, FileAccess.Write)
                lzRemoteFile.FileByteStream.CopyTo(lzFileStream)
            End Using
            lzRemoteFile.FileByteStream.Close()

            Return 0

        Catch loError As FaultException(Of FileNotFoundException)
            Return rzErr.AddError(CimeraUiError.CIU320(rstrFileName, rstrServerFilePath))

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU120("File Download Server", loError))

        End Try

    End Function

    ''' <summary>
    ''' Sends rstrLocalFilePath to rstrServerFilePath with its last write time. The server
    ''' refuses a file that already exists there.
    ''' </summary>
    Public Function UploadFile(ByVal rstrFileName As String, ByVal rstrServerFilePath As String, ByVal rstrLocalFilePath As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lzRemoteFile As New NewRemoteFile

        Try
            Using lzFileStream As New FileStream(rstrLocalFilePath, FileMode.Open, FileAccess.Read)
                lzRemoteFile.Filepath = rstrServerFilePath
                lzRemoteFile.LastUpdatedTimeUTC = File.GetLastWriteTimeUtc(rstrLocalFilePath)
                lzRemoteFile.FileByteStream = lzFileStream
                mzUploadFiles.UploadFile(lzRemoteFile)
            End Using

            Return 0

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU120("File Upload Server", loError))

        End Try

    End Function
#End Region

End Class
