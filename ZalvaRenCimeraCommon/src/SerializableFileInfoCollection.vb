' Collects every file under a directory tree, recording each one's path relative to the root
' together with its last-write time as a local CimeraDateTime. The walk is recursive: each
' subdirectory is processed before the directory's own files. The relative path is the collection
' key; Add and AddReplace hand it to AddItem and AddReplaceItem respectively.
Option Explicit On
Option Strict On

<Serializable()>
Public Class SerializableFileInfoCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New(rstrPath As String)
        ' A missing root throws before any walking starts.
        If Not IO.Directory.Exists(rstrPath) Then Throw New IO.DirectoryNotFoundException

        AddFilesFromDirectory(rstrPath, rstrPath)
    End Sub

    ''' <summary>
    ''' rstrPath stays the root in every recursive call while rstrDirectoryPath moves down, so each
    ''' relative path is measured from the root.
    ''' </summary>
    Private Sub AddFilesFromDirectory(rstrPath As String, rstrDirectoryPath As String)
        Dim zstrDirectory As String
        Dim zstrFilePath As String
        Dim zzFileInfo As IO.FileInfo
        Dim zCimeraDateTime As CimeraDateTime

        For Each zstrDirectory In IO.Directory.GetDirectories(rstrDirectoryPath)
            AddFilesFromDirectory(rstrPath, zstrDirectory)
        Next

        For Each zstrFilePath In IO.Directory.GetFiles(rstrDirectoryPath)
            zzFileInfo = New IO.FileInfo(zstrFilePath)
            ' FileInfo.LastWriteTime is local time, hence eLocal.
            zCimeraDateTime = New CimeraDateTime(zzFileInfo.LastWriteTime, CimeraDateTime.TimeZoneMode.eLocal)
            ' Trims trailing separators from the root, then skips one more character for the
            ' separator: root "C:\data\" trims to "C:\data" (7 characters), so "C:\data\sub\a.txt"
            ' is cut at index 8 to "sub\a.txt".
            Add(New SerializableFileInfo(zstrFilePath.Substring(rstrPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Length + 1), zCimeraDateTime))
        Next
    End Sub

    Public Sub New(info As System.Runtime.Serialization.SerializationInfo,
                   context As System.Runtime.Serialization.StreamingContext)

        'This support .NET serialization, which isn't the recommended 
        'approach for Cloud persistence.
        MyBase.New(info, context)
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New SerializableFileInfo(rzSO))
    End Sub

    Public Sub Add(rzFileInfo As SerializableFileInfo)
        AddItem(rzFileInfo, rzFileInfo.RelativeFilePath)

    End Sub

    Public Sub AddReplace(rzFileInfo As SerializableFileInfo)
        AddReplaceItem(rzFileInfo, rzFileInfo.RelativeFilePath)
    End Sub

    Default Public Overloads ReadOnly Property Item(rintIndex As Integer) As SerializableFileInfo
        Get
            Return CType(MyBase.Item(rintIndex), SerializableFileInfo)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(rstrRelativeFilePath As String) As SerializableFileInfo
        Get
            Return CType(MyBase.Item(rstrRelativeFilePath), SerializableFileInfo)
        End Get
    End Property
End Class
