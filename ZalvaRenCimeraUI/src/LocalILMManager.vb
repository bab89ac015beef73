' Keeps item library files in a local folder under the common application data path and moves them
' to and from the server's item library through the session. GetItemLibraryMember downloads a
' member only when it is not already in that folder, then hands back or copies the local file.
' CreateItemLibraryMember uploads a local file under a new unique name and records the upload in a
' LocalFileCollection keyed by path. A later call for the same unchanged file then returns the
' earlier name without uploading again. That record lasts only as long as the manager instance.
Imports ZalvaRen.Cimera.Common
Imports System.IO

Public Class LocalILMManager
    Private mstrILMCacheDir As String
    Private mzSession As Session

    Private mzTransferredFiles As LocalFileCollection

    ''' <summary>
    ''' The cache folder is created here if absent, so later downloads can write into it.
    ''' </summary>
    Public Sub New(ByRef rzSession As Session)
        mzSession = rzSession
        mstrILMCacheDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
                              & "\ZalvaRen\Cimera\Client\" _
                              & "ItemLibraryCache"
        If Not System.IO.Directory.Exists(mstrILMCacheDir) Then
            System.IO.Directory.CreateDirectory(mstrILMCacheDir)

        End If

        mzTransferredFiles = New LocalFileCollection
    End Sub

    ''' <summary>
    ''' The cached copy is named by the ID after its first four characters, so an ID shorter than
    ''' four throws and becomes CIU001. A file already in the folder is used as it is and never
    ''' downloaded again. An empty or Nothing target path returns the cache path to the caller; any
    ''' other path receives a copy, overwriting an existing file.
    ''' </summary>
    Public Function GetItemLibraryMember(ByVal rstrFileName As String, ByVal rstrItemLibraryID As String, ByRef rstrTargetFilePath As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lstrCacheFilePath As String
        Dim lstrCimeraFilePath As String
        Dim lintRC As Integer

        Try
            lstrCacheFilePath = Path.Combine(mstrILMCacheDir, rstrItemLibraryID.Substring(4))
            If Not File.Exists(lstrCacheFilePath) Then
                lstrCimeraFilePath = Path.Combine(mzSession.CimeraDb.GetItemLibrary(), rstrItemLibraryID.Substring(4))
                lintRC = mzSession.DownloadFile(rstrFileName, lstrCimeraFilePath, lstrCacheFilePath, rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

            End If

            If rstrTargetFilePath = "" Then
                rstrTargetFilePath = lstrCacheFilePath

            Else
                File.Copy(lstrCacheFilePath, rstrTargetFilePath, True)

            End If

            Return 0

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(loError))

        End Try

    End Function

    ''' <summary>
    ''' Example of the name: C:\work\QuarterlyEngineeringReportFinal.docx has a 31-character base
    ''' name, cut to QuarterlyEngineeringRepor and given back its extension, then prefixed with a
    ''' new GUID and a space. A file already uploaded from the same path, with unchanged size and
    ''' UTC write time, returns its earlier name with no upload.
    ''' </summary>
    Public Function CreateItemLibraryMember(ByVal rstrLocalFilePath As String, ByRef rstrItemLibraryFileName As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lstrItemLibraryFileName As String
        Dim lzFileInfo As FileInfo
        Dim lstrCimeraFilePath As String
        Dim lintRC As Integer

        Try
            lzFileInfo = New FileInfo(rstrLocalFilePath)

            If mzTransferredFiles.Exists(rstrLocalFilePath) Then
                If Not mzTransferredFiles(rstrLocalFilePath).IsFileUpdated(lzFileInfo) Then
                    ' Already transferred this file...
                    '
                    rstrItemLibraryFileName = mzTransferredFiles(rstrLocalFilePath).ItemLibraryFileName
                    Return 0

                End If

            End If

            lstrItemLibraryFileName = Path.GetFileName(rstrLocalFilePath)
            If Path.GetFileNameWithoutExtension(lstrItemLibraryFileName).Length > 25 Then
                lstrItemLibraryFileName = Path.GetFileNameWithoutExtension(lstrItemLibraryFileName).Substring(0, 25).Trim & Path.GetExtension(lstrItemLibraryFileName)

            End If
            ' The GUID prefix keeps names distinct in the item library even when two local files
            ' share a name.
            lstrItemLibraryFileName = Guid.NewGuid().ToString() & " " & lstrItemLibraryFileName

            lstrCimeraFilePath = Path.Combine(mzSession.CimeraDb.GetItemLibrary(), lstrItemLibraryFileName)

            lintRC = mzSession.UploadFile(rstrLocalFilePath, lstrCimeraFilePath, rstrLocalFilePath, rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            ' Recorded only after a successful upload. The full file size is kept as a Long.
            mzTransferredFiles.AddReplace(New LocalFile(rstrLocalFilePath, lzFileInfo.Length, lzFileInfo.LastWriteTimeUtc, lstrItemLibraryFileName))
            rstrItemLibraryFileName = lstrItemLibraryFileName

            Return 0

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(loError))

        End Try

    End Function

End Class

''' <summary>
''' Keys each LocalFile by its FilePath; Add and AddReplace differ only in the base method they
''' call.
''' </summary>
Public Class LocalFileCollection
    Inherits KeyedCollectionBase

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub Add(ByRef rzLocalFile As LocalFile)
        MyBase.AddItem(rzLocalFile, rzLocalFile.FilePath)

    End Sub

    Public Sub AddReplace(ByRef rzLocalFile As LocalFile)
        MyBase.AddReplaceItem(rzLocalFile, rzLocalFile.FilePath)

    End Sub

    ''' <summary>
    ''' Two default properties: an integer index, and the file path key that LocalILMManager uses.
    ''' </summary>
    Default Public ReadOnly Property GetLocalFile(ByVal rintIndex As Integer) As LocalFile
        Get
            Return CType(MyBase.GetItem(rintIndex), LocalFile)

        End Get
    End Property

    Default Public ReadOnly Property GetLocalFile(ByVal rstrFilePath As String) As LocalFile
        Get
            Return CType(MyBase.GetItem(rstrFilePath), LocalFile)

        End Get
    End Property

End Class

''' <summary>
''' Holds the size twice: mintFileSize for the Integer FileSize property, capped at
''' Integer.MaxValue, and mlngFileSize with the full length for comparisons. Example: a
''' 3,000,000,000-byte file gives FileSize 2,147,483,647, while IsFileUpdated compares against
''' 3,000,000,000.
''' </summary>
Public Class LocalFile
    Private mstrFilePath As String
    Private mintFileSize As Integer
    Private mlngFileSize As Long
    Private mdteLastUpdated As Date
    Private mstrItemLibraryFileName As String

    Public Sub New(ByVal rstrFilePath As String, ByVal rintFileSize As Integer, ByVal rdteLastUpdated As Date, ByVal rstrItemLibraryFileName As String)
        mstrFilePath = rstrFilePath
        mintFileSize = rintFileSize
        mlngFileSize = rintFileSize
        mdteLastUpdated = rdteLastUpdated
        mstrItemLibraryFileName = rstrItemLibraryFileName
    End Sub

    Public Sub New(ByVal rstrFilePath As String, ByVal rlngFileSize As Long, ByVal rdteLastUpdated As Date, ByVal rstrItemLibraryFileName As String)
        ' Chains to the Integer constructor with a clamped size so every field is set, then
        ' overwrites the Long field with the full value.
        Me.New(rstrFilePath, CInt(Math.Min(rlngFileSize, Integer.MaxValue)), rdteLastUpdated, rstrItemLibraryFileName)
        mlngFileSize = rlngFileSize
    End Sub

    ''' <summary>
    ''' Any difference in length, or between the stored time and LastWriteTimeUtc, counts as
    ''' updated; the time must have been stored in UTC, as CreateItemLibraryMember does.
    ''' </summary>
    Public Function IsFileUpdated(ByRef rzFileInfo As FileInfo) As Boolean
        If mlngFileSize = rzFileInfo.Length AndAlso mdteLastUpdated = rzFileInfo.LastWriteTimeUtc Then
            Return False

        End If

        Return True
    End Function

    Public ReadOnly Property FilePath() As String
        Get
            Return mstrFilePath
        End Get
    End Property

    Public ReadOnly Property FileSize() As Integer
        Get
            Return mintFileSize
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As Date
        Get
            Return mdteLastUpdated
        End Get
    End Property

    Public ReadOnly Property ItemLibraryFileName() As String
        Get
            Return mstrItemLibraryFileName
        End Get
    End Property

End Class
