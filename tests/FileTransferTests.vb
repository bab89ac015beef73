Imports System.IO
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' The plug-in list, and item library files moved by the client's LocalILMManager through the
''' streamed file services. LocalILMManager caches under CommonApplicationData (/usr/share on
''' Mono); each test removes the cached files it made.
''' </summary>
Public Class FileTransferTests
    Implements IClassFixture(Of ServerFixture), IDisposable

    Private ReadOnly mzServer As ServerFixture
    Private ReadOnly mstrLocalDir As String = Path.Combine(Path.GetTempPath(), "cimera-client-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mzCachedFiles As New List(Of String)

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
        Directory.CreateDirectory(mstrLocalDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrLocalDir, True)
        For Each strFile As String In mzCachedFiles
            File.Delete(strFile)
        Next
    End Sub

    Private Function LocalFile(ByVal rstrName As String, ByVal rstrText As String) As String
        Dim strPath As String = Path.Combine(mstrLocalDir, rstrName)
        File.WriteAllText(strPath, rstrText)
        Return strPath
    End Function

    Private Function ServerFile(ByVal rstrItemLibraryFileName As String) As String
        Return Path.Combine(mzServer.Folder, "Item Library", rstrItemLibraryFileName)
    End Function

    ''' <summary>Fetches an item library file into the local cache; returns the cached path.</summary>
    Private Function Fetch(ByVal rzILM As LocalILMManager, ByVal rstrItemLibraryFileName As String, ByRef rzErr As ErrorInfo) As String
        Dim strCachePath As String = ""
        rzErr = New ErrorInfo
        If rzILM.GetItemLibraryMember("Attachment", "ILM:" & rstrItemLibraryFileName, strCachePath, rzErr) <= 4 Then mzCachedFiles.Add(strCachePath)
        Return strCachePath
    End Function

    <Fact>
    Public Sub PlugInListShowsThePlugInFolder()
        Dim zErr As ErrorInfo = Nothing
        Dim zAdmin = mzServer.Logon()
        Query(mzServer, zAdmin, New ServerRequest_GetPlugInFileList, zErr)
        Assert.Contains("Plug-in Directory does not exist: PlugIns", zErr.ToString())

        Directory.CreateDirectory(Path.Combine(mzServer.Folder, "PlugIns", "Reports"))
        File.WriteAllText(Path.Combine(mzServer.Folder, "PlugIns", "Tool.dll"), "tool")
        File.WriteAllText(Path.Combine(mzServer.Folder, "PlugIns", "Reports", "Weekly.rpt"), "report")
        Dim zFiles = Query(mzServer, zAdmin, New ServerRequest_GetPlugInFileList, zErr).PlugInFiles
        Assert.Equal(0, zErr.RC)
        Dim zPaths As New List(Of String)
        For Each zFile As SerializableFileInfo In zFiles
            zPaths.Add(zFile.RelativeFilePath)
        Next
        zPaths.Sort()
        Assert.Equal({"Reports/Weekly.rpt", "Tool.dll"}, zPaths)
    End Sub

    <Fact>
    Public Sub ItemLibraryFilesGoUpAndComeBack()
        Dim zErr As New ErrorInfo
        Dim zILM As New LocalILMManager(mzServer.Logon())
        Dim strLocal = LocalFile("Network diagram.txt", "router -> switch")
        Dim strName As String = ""
        Assert.Equal(0, zILM.CreateItemLibraryMember(strLocal, strName, zErr))
        Assert.EndsWith(" Network diagram.txt", strName)
        Assert.Equal("router -> switch", File.ReadAllText(ServerFile(strName)))
        Assert.Equal(File.GetLastWriteTimeUtc(strLocal), File.GetLastWriteTimeUtc(ServerFile(strName)), TimeSpan.FromMilliseconds(1))

        Assert.Equal("router -> switch", File.ReadAllText(Fetch(zILM, strName, zErr)))
        Assert.Equal(0, zErr.RC)
        Dim strCopy As String = Path.Combine(mstrLocalDir, "copy.txt")
        Assert.Equal(0, zILM.GetItemLibraryMember("Attachment", "ILM:" & strName, strCopy, zErr))
        Assert.Equal("router -> switch", File.ReadAllText(strCopy))

        ' A file missing on the server comes back as the file-not-found fault.
        Fetch(zILM, "Missing.txt", zErr)
        Assert.Contains("CIU320E", zErr.ToString())
    End Sub

    <Fact>
    Public Sub FilesAreSentAndFetchedOnce()
        Dim zErr As New ErrorInfo
        Dim zSession = mzServer.Logon()
        Dim zILM As New LocalILMManager(zSession)
        Dim strLocal = LocalFile("Notes.txt", "first")
        Dim strName As String = "", strAgain As String = ""
        zILM.CreateItemLibraryMember(strLocal, strName, zErr)
        zILM.CreateItemLibraryMember(strLocal, strAgain, zErr)
        Assert.Equal(strName, strAgain)

        ' A cached file is not fetched again, even when the server's copy has gone.
        Fetch(zILM, strName, zErr)
        File.Delete(ServerFile(strName))
        Assert.Equal("first", File.ReadAllText(Fetch(zILM, strName, zErr)))

        ' A changed file is sent under a new name; the server never overwrites one it holds.
        File.WriteAllText(strLocal, "second, longer")
        zILM.CreateItemLibraryMember(strLocal, strAgain, zErr)
        Assert.NotEqual(strName, strAgain)
        Assert.True(zSession.UploadFile("Notes.txt", Path.Combine("Item Library", strAgain), LocalFile("Other.txt", "other"), zErr) > 4)
        Assert.Equal("second, longer", File.ReadAllText(ServerFile(strAgain)))

        ' Paths outside the item library are refused: nothing is written there, and no file there is sent.
        Assert.True(zSession.UploadFile("Notes.txt", Path.Combine("Item Library", "..", "Notes.txt"), strLocal, zErr) > 4)
        Assert.False(File.Exists(Path.Combine(mzServer.Folder, "Notes.txt")))
        Assert.True(zSession.DownloadFile("CimeraDB.Config", "CimeraDB.Config", Path.Combine(mstrLocalDir, "Config.txt"), zErr) > 4)
        Assert.False(File.Exists(Path.Combine(mstrLocalDir, "Config.txt")))
    End Sub

End Class
