Imports System.IO
Imports System.ServiceModel

''' <summary>
''' PerCall gives each request a fresh service instance, so nothing carries over between downloads.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class FileDownloadServer
  Implements IDownloadFiles


  Public Function DownloadFile(ByVal rzRequest As DownloadRequest) As RemoteFile Implements IDownloadFiles.DownloadFile
    ' The item-library check runs before the path is touched, so paths outside every configured
    ' library are refused.
    If Not FileUploadServer.IsInItemLibrary(rzRequest.FilePath) Then Throw New UnauthorizedAccessException("Not in an item library: " & rzRequest.FilePath)
    Dim xFile As FileInfo = New FileInfo(rzRequest.FilePath)

    If Not xFile.Exists Then Throw New FaultException(Of FileNotFoundException)(New FileNotFoundException("File not found on server: " & rzRequest.FilePath))

    ' The stream is left open and passed to RemoteFile with the FileInfo.
    Dim fs = New FileStream(rzRequest.FilePath, FileMode.Open, FileAccess.Read)

    Return New RemoteFile(xFile, fs)
  End Function

End Class
