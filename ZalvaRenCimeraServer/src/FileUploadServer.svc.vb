Imports System.IO
Imports System.ServiceModel
Imports ZalvaRen.Cimera.Common

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class FileUploadServer
  Implements IUploadFiles


  ''' <summary>
  ''' True when rstrFilePath lies inside the item library of a database in CimeraDB.Config, read
  ''' from where UpdateServer.Start reads it. The file services move no other file.
  ''' </summary>
  Friend Shared Function IsInItemLibrary(ByVal rstrFilePath As String) As Boolean
    Dim strConfigFilePath As String = CimeraDbConfigManager.DBCONFIG_FILE_NAME
    If Not File.Exists(strConfigFilePath) Then strConfigFilePath = CimeraDbConfigManager.GetDefaultConfigFilePath()
    Dim zCimeraDbConfigMgr As New CimeraDbConfigManager(strConfigFilePath)
    If zCimeraDbConfigMgr.LoadDBConfig(New ErrorInfo) > 4 Then Return False

    Dim strFullPath As String = Path.GetFullPath(rstrFilePath)
    For Each zCimeraDb As CimeraDb In zCimeraDbConfigMgr.CimeraDbs()
      ' The separator after the folder keeps "Item Library2" out of "Item Library".
      If strFullPath.StartsWith(Path.GetFullPath(zCimeraDb.GetItemLibrary()).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Return True
    Next
    Return False
  End Function

  Public Sub UploadFile(ByVal rzRemoteFile As NewRemoteFile) Implements IUploadFiles.UploadFile
    Dim blnCreated As Boolean = False
    Try
      If Not IsInItemLibrary(rzRemoteFile.Filepath) Then Throw New UnauthorizedAccessException("Not in an item library: " & rzRemoteFile.Filepath)
      Dim strDirectory As String = Path.GetDirectoryName(rzRemoteFile.Filepath)
      If Directory.Exists(strDirectory) Then
        If File.Exists(rzRemoteFile.Filepath) Then
          'ultimately may need to overwrite, but not necessary at this time
          Throw New FileAlreadyExistsException(rzRemoteFile.Filepath)
        End If
      Else
        Directory.CreateDirectory(strDirectory)
      End If

      Dim intBufferSize As Integer = 4096 '4KB
      Dim abyteBlock(0 To intBufferSize - 1) As Byte

      Using fileStream As FileStream = New FileStream(rzRemoteFile.Filepath, FileMode.CreateNew, FileAccess.Write)
        blnCreated = True
        While (True)
          Dim intBytesRead As Integer = rzRemoteFile.FileByteStream.Read(abyteBlock, 0, intBufferSize)

          If intBytesRead = 0 Then Exit While

          fileStream.Write(abyteBlock, 0, intBytesRead)
        End While
        fileStream.Close()
      End Using

      File.SetLastWriteTimeUtc(rzRemoteFile.Filepath, rzRemoteFile.LastUpdatedTimeUTC)

    Catch ex As Exception When Not TypeOf ex Is FileAlreadyExistsException
      If blnCreated AndAlso File.Exists(rzRemoteFile.Filepath) Then File.Delete(rzRemoteFile.Filepath)

      Throw
    End Try

  End Sub

End Class
