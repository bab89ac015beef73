' Builds a keyed list of the plug-in files found under a master directory. Each entry holds the
' file's path relative to that directory and its local last-write time. The directory constructor
' walks subfolders before each folder's own files and keys every entry by its relative path.
' NewMember rebuilds one entry from a SerializedObject, reading the path and date in the order
' SerializeObject writes them.
Imports System.Runtime.Serialization
Imports System.IO

<Serializable()> Public Class PlugInFileInfoCollection
	Inherits SerializableKeyedCollectionBase

	Public Sub New(ByVal rstrPlugInMasterPath As String, ByVal rzErr As ErrorInfo)
		If Not Directory.Exists(rstrPlugInMasterPath) Then
			' An empty path adds no error, so the collection just stays empty.
			If rstrPlugInMasterPath <> "" Then
				rzErr.AddError(CimeraError.CIM270(rstrPlugInMasterPath))
			End If
		Else
			AddFilesFromDirectory(rstrPlugInMasterPath, rstrPlugInMasterPath)
		End If
	End Sub

	Private Sub AddFilesFromDirectory(ByVal rstrPlugInMasterPath As String, ByVal rstrDirectoryPath As String)
		' Subfolders are handled before the current folder's files, so deeper files are added
		' first. The master path is passed down unchanged, so every relative path is cut from the
		' same root.
		For Each lstrDirectory As String In Directory.GetDirectories(rstrDirectoryPath)
			AddFilesFromDirectory(rstrPlugInMasterPath, lstrDirectory)
		Next

		For Each lstrFile As String In Directory.GetFiles(rstrDirectoryPath)
			Dim lzFI As New System.IO.FileInfo(lstrFile)
			Dim lzLocalLastModifiedDate As New CimeraDateTime(lzFI.LastWriteTime, CimeraDateTime.TimeZoneMode.eLocal)
			' Cuts off the master path and one separator, e.g. "C:\PlugIns" or "C:\PlugIns\" and
			' "C:\PlugIns\Sub\a.dll" give "Sub\a.dll".
			Me.Add(New PlugInFileInfo(lstrFile.Substring(rstrPlugInMasterPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Length + 1), lzLocalLastModifiedDate))
		Next
	End Sub

	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.New(info, context)
	End Sub
	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.new(rzSO)
	End Sub

	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		Me.Add(New PlugInFileInfo(rzSO))
	End Sub

	Public Overloads Sub Add(ByVal rzPlugInFileInfo As PlugInFileInfo)
		' The relative path is the key, so it must be unique across the whole tree, not just
		' within one folder.
		Me.AddItem(rzPlugInFileInfo, rzPlugInFileInfo.RelativeFilePath)
	End Sub

	Public Overloads Sub AddReplace(ByVal rzPlugInFileInfo As PlugInFileInfo)
		Me.AddReplaceItem(rzPlugInFileInfo, rzPlugInFileInfo.RelativeFilePath)
	End Sub

	Default Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As PlugInFileInfo
		Get
			Return DirectCast(MyBase.List(rintIndex), PlugInFileInfo)
		End Get
	End Property
	Default Overloads ReadOnly Property Item(ByVal rstrRelativeFilePath As String) As PlugInFileInfo
		Get
			Return DirectCast(MyBase.Item(rstrRelativeFilePath), PlugInFileInfo)
		End Get
	End Property

End Class

Public Class PlugInFileInfo
	Implements ICimeraSerializable

	Private mstrRelativeFilePath As String
	Private mzLastUpdate As CimeraDateTime

	Public Sub New(ByVal rstrRelativeFilePath As String, ByVal rzLastUpdate As CimeraDateTime)
		mstrRelativeFilePath = rstrRelativeFilePath
		mzLastUpdate = rzLastUpdate

	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)

		mstrRelativeFilePath = rzSO.GetString(0)
		' Index 1 holds the text from CimeraDateTime.ToString, which the CimeraDateTime string
		' constructor parses back.
		mzLastUpdate = New CimeraDateTime(rzSO.GetString(1))
	End Sub

	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		' The path and then the date are written here, matching indices 0 and 1 in the
		' SerializedObject constructor; changing either order breaks round-tripping.
		Return New SerializedObject(Me.GetType.Name, Nothing, _
					mstrRelativeFilePath, _
					mzLastUpdate.ToString())
	End Function

	Public ReadOnly Property RelativeFilePath() As String
		Get
			Return mstrRelativeFilePath
		End Get
	End Property

	Public ReadOnly Property LastUpdate() As CimeraDateTime
		Get
			Return mzLastUpdate
		End Get
	End Property

End Class
