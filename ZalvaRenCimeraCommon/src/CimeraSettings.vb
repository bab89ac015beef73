' Keeps string settings in a KeyedCollection keyed by name, with typed getters and setters that
' convert values to and from strings. The parameterless constructor fills the collection from the
' application configuration's AppSettings and leaves the file name empty. That empty name turns
' LoadSettings and SaveSettings into no-ops that return 0. The file-based constructors only record
' a location; LoadSettings must then be called to read a Settings root of Setting elements with
' Name and Value attributes, and SaveSettings writes the same shape to the per-user application
' data folder. Both report failure by returning the code from rzErr.AddError rather than by
' throwing.
Imports System.Xml
Imports System.IO
''' <summary>
''' Allocates a KeyedCollection to hold the key value pairs stored in an XML settings file
''' such as Cimera.xml
''' </summary>
''' <remarks></remarks>
Public Class CimeraSettings


#Region "Variables"
  ''' <summary>
  ''' An empty file name marks that no settings file is attached, and both LoadSettings and
  ''' SaveSettings check for it first.
  ''' </summary>
  Private mstrFileName As String = ""
  ''' <summary>
  ''' This directory is only the first place searched when reading; it is never used for writing.
  ''' </summary>
  Private mstrFileDir As String
  Private mzSettings As KeyedCollection
#End Region

#Region "Non-Shared Functions"

  ''' <remarks>mstrFileName == ""</remarks>
  Sub New()
    Dim lzRegistry As Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
    mzSettings = New KeyedCollection
    Dim entry As String
    For Each entry In lzRegistry.Keys
      ' Each AppSettings entry is added with its value first and its key second, the same argument
      ' order LoadSettings uses.
      mzSettings.Add(lzRegistry(entry), entry)
    Next
    ' this constructor invalidates mstrFileName to ensure no attempt is ever made to write a settings file
    ' its purpose is to read in windows application configuration settings
  End Sub

  Sub New(ByVal rstrFileName As String)
    mstrFileName = rstrFileName
    ' With an empty directory, the first read candidate becomes the file name after a lone
    ' separator. When that file is absent, the application data fallbacks in
    ' SettingsFileName_ReadFrom are tried.
    mstrFileDir = "" ' Use Default
    mzSettings = New KeyedCollection
  End Sub

  Sub New(ByVal rstrFileDir As String, ByVal rstrFileName As String)
    mstrFileDir = rstrFileDir
    mstrFileName = rstrFileName
    mzSettings = New KeyedCollection
  End Sub

  Public Function LoadSettings(ByVal rzErr As ErrorInfo, ByVal rblnTolerateFileNotFound As Boolean) As Integer
    ' Load an XML Document stored in mstrFileName
    'return 0 on success.  Return rzErr.AddError (and return value) on failure
    If mstrFileName = "" Then Return 0

    ' The path is resolved once here and reused for the existence check, the load and any error
    ' message.
    Dim lstrPath As String = SettingsFileName_ReadFrom


    If Not File.Exists(lstrPath) Then
      If rblnTolerateFileNotFound Then
        ' A missing file, when tolerated, leaves the collection unchanged and still counts as
        ' success.
        Return 0
      End If
      Return rzErr.AddError(CimeraError.CIM106(lstrPath))
    End If
    Dim lxmlDoc As New XmlDocument
    Dim lxmlList As XmlNodeList
    Dim lxmlNode As XmlNode
    ' With no resolver set, Load does not fetch external resources such as DTDs or entities that
    ' the file references.
    lxmlDoc.XmlResolver = Nothing
    Try
      ' Only an XmlException is turned into an error code here. Other exceptions from Load, such
      ' as file access errors, propagate to the caller.
      lxmlDoc.Load(lstrPath)
    Catch ex As XmlException
      ' Xml syntax exception
      Return rzErr.AddError(CimeraError.CIM105(lstrPath, ex))
    End Try

    ' The absolute path selects only Setting children of a root named Settings. A file with any
    ' other root yields no nodes, which leaves an empty collection.
    lxmlList = lxmlDoc.DocumentElement.SelectNodes("/Settings/Setting")
    ' Earlier contents are discarded only after the file has parsed. If a later node fails, the
    ' settings added before it remain in this new collection.
    mzSettings = New KeyedCollection
    For Each lxmlNode In lxmlList
      Dim lstrName, lstrValue As String
      lstrName = ""
      lstrValue = ""
      Try
        ' ItemOf returns Nothing for a missing attribute, so .Value raises the
        ' NullReferenceException caught below. At that point lstrName is still "" if Name was
        ' missing, or holds the name if only Value was missing.
        lstrName = lxmlNode.Attributes.ItemOf("Name").Value
        lstrValue = lxmlNode.Attributes.ItemOf("Value").Value
      Catch ex As System.NullReferenceException
        ' Constraint Violation,
        ' ie. <Setting> node must have both a Name and Value attribute
        Return rzErr.AddError(CimeraError.CIM104(lstrPath, lstrName))
      End Try
      mzSettings.Add(lstrValue, lstrName)
    Next lxmlNode
    Return 0
  End Function

  Public Function SaveSettings(ByVal rzErr As ErrorInfo) As Integer
    ' Save the settings currently held in the collection to an XMLDocument 
    ' located in the user's application data directory

    ' return 0 on success.  Return rzErr.AddError (and return value) on failure
    If mstrFileName = "" Then Return 0
    Try

      ' Saving always goes to the per-user folder, whichever location the settings were read from,
      ' and the folder is created on the first save.
      If Not Directory.Exists(SettingsFileName_WriteToFolder) Then
        Directory.CreateDirectory(SettingsFileName_WriteToFolder)
      End If

      ' FileMode.Create overwrites any existing file, so the saved file holds exactly the current
      ' collection.
      Using lzFileStream As New FileStream(SettingsFileName_WriteToFile, FileMode.Create)
        ' Passing Nothing as the encoding makes the writer use UTF-8. No XML declaration is
        ' written, because WriteStartDocument is never called.
        Using lxmlWriter As New Xml.XmlTextWriter(lzFileStream, Nothing)
          Dim nIdx As Integer
          Dim strKey As String

          lxmlWriter.Formatting = Xml.Formatting.Indented
          lxmlWriter.WriteStartElement("Settings")
          ' The collection is indexed from 1 to Count, so entries are written in collection order.
          ' For example, two settings produce two Setting elements under one Settings root.
          For nIdx = 1 To mzSettings.Count
            lxmlWriter.WriteStartElement("Setting")
            strKey = mzSettings.Key(nIdx)
            lxmlWriter.WriteAttributeString("Name", strKey)
            lxmlWriter.WriteAttributeString("Value", CStr(mzSettings(nIdx)))
            lxmlWriter.WriteEndElement()
          Next nIdx
          lxmlWriter.WriteEndElement()
          lxmlWriter.Close()
        End Using
        lzFileStream.Close()
      End Using


      Return 0
    Catch ex As IOException
      ' Permissions error, filename invalid, etc.
      Return rzErr.AddError(CimeraError.CIM107(mstrFileName, ex))
    End Try
  End Function

  Public Function GetInteger(ByVal rstrKey As String, ByVal rintDefault As Integer) As Integer
    If Not mzSettings.Exists(rstrKey) Then
      Return rintDefault
    Else
      ' The default is used only when the key is absent. A stored value that is not an integer
      ' string, such as "abc", makes Convert.ToInt32 throw instead.
      Return Convert.ToInt32(mzSettings(rstrKey))
    End If
  End Function

  Public Function GetString(ByVal rstrKey As String, ByVal rstrDefault As String) As String
    If Not mzSettings.Exists(rstrKey) Then
      Return rstrDefault
    Else
      Return CStr(mzSettings(rstrKey))
    End If
  End Function

  Public Function GetBoolean(ByVal rstrKey As String, ByVal rblnDefault As Boolean) As Boolean
    If Not mzSettings.Exists(rstrKey) Then
      Return rblnDefault
    Else
      ' CBool reads the "True" and "False" strings that SetBoolean writes. It also accepts numeric
      ' strings, where "0" gives False and any other number gives True.
      Return CBool(mzSettings(rstrKey))
    End If
  End Function

  Public Sub SetInteger(ByVal rstrKey As String, ByVal rintValue As Integer)
    ' The value is stored in its string form, so 42 becomes "42", which GetInteger converts back.
    mzSettings.AddReplace(CStr(rintValue), rstrKey)
  End Sub

  Public Sub SetString(ByVal rstrKey As String, ByVal rstrValue As String)
    mzSettings.AddReplace(rstrValue, rstrKey)
  End Sub

  Public Sub SetBoolean(ByVal rstrKey As String, ByVal rblnValue As Boolean)
    ' CStr(True) gives "True", which CBool in GetBoolean reads back.
    mzSettings.AddReplace(CStr(rblnValue), rstrKey)
  End Sub


  Public Sub PluginSettings_Set(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rintValue As Integer)
    ' Plugin settings share the same collection under a composed key. For example, plugin "Grid"
    ' with key "Width" becomes "PLUGIN_Grid_Width".
    SetInteger("PLUGIN_" & rstrPluginName & "_" & rstrKey, rintValue)
  End Sub

  Public Sub PluginSettings_Set(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rstrValue As String)
    SetString("PLUGIN_" & rstrPluginName & "_" & rstrKey, rstrValue)
  End Sub

  Public Sub PluginSettings_Set(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rblnValue As Boolean)
    SetBoolean("PLUGIN_" & rstrPluginName & "_" & rstrKey, rblnValue)
  End Sub

  Public Function PluginSettings_Get(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rintDefault As Integer) As Integer
    Return GetInteger("PLUGIN_" & rstrPluginName & "_" & rstrKey, rintDefault)
  End Function

  Public Function PluginSettings_Get(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rstrDefault As String) As String
    Return GetString("PLUGIN_" & rstrPluginName & "_" & rstrKey, rstrDefault)
  End Function

  Public Function PluginSettings_Get(ByVal rstrPluginName As String, ByVal rstrKey As String, ByVal rblnDefault As Boolean) As Boolean
    Return GetBoolean("PLUGIN_" & rstrPluginName & "_" & rstrKey, rblnDefault)
  End Function

  Public Sub Delete(ByVal rstrKey As String)
    ' An absent key is ignored, so deleting the same key twice does no harm.
    If mzSettings.Exists(rstrKey) Then
      mzSettings.Remove(rstrKey)
    End If
  End Sub

  Public Function Exists(ByVal rstrKey As String) As Boolean
    Return mzSettings.Exists(rstrKey)
  End Function

  Public ReadOnly Property Keys() As Strings
    Get
      Return mzSettings.Keys
    End Get
  End Property

#End Region

#Region "Properties"

  '---------------------------------------------------------------------
  ReadOnly Property SettingsFileName_ReadFrom() As String
    '---------------------------------------------------------------------
    Get
      ' Three candidates are tried in order. First comes the constructor's directory, then a fixed
      ' subfolder under the per-user application data folder, then the same subfolder under the
      ' all-users application data folder.
      Dim lstrPath As String = mstrFileDir + Path.DirectorySeparatorChar + mstrFileName
      If Not File.Exists(lstrPath) Then
        ' Backforwards compatibility.  Pre-2008, we used the wrong directory.
        ' It's OK though, the file will be migrated if the app saves it.
        lstrPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZalvaRen", "Cimera", mstrFileName)
        If Not File.Exists(lstrPath) Then
          ' The last candidate is returned even when it does not exist, and the File.Exists check
          ' in LoadSettings decides what happens next.
          lstrPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZalvaRen", "Cimera", mstrFileName)
        End If
      End If
      Return lstrPath
    End Get
  End Property


  '---------------------------------------------------------------------
  Shared ReadOnly Property SettingsFileName_WriteToFolder() As String
    '---------------------------------------------------------------------
    ' Helper Function.
    ' Only change SettingsFileName_WriteToFile and SettingsFileName_WriteToFolder
    Get
      ' This depends only on the user's application data folder and not on any instance state. The
      ' same folder is also the second read candidate.
      Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZalvaRen", "Cimera")
    End Get
  End Property

  '---------------------------------------------------------------------
  ReadOnly Property SettingsFileName_WriteToFile() As String
    '---------------------------------------------------------------------
    Get
      ' The write path ignores mstrFileDir, so a directory given to the constructor is only ever
      ' read from.
      Return Path.Combine(SettingsFileName_WriteToFolder, mstrFileName)
    End Get
  End Property

#End Region

End Class
