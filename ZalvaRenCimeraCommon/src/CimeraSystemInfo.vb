''' <summary>
''' Holds status snapshot types for the system. CimeraSystemInfo is a plain bag of public fields
''' that groups status, configuration, error text and recent log text for each service. CimeraStatus
''' carries a database status code, a cache level and a schema level. SchemaLevel parses and
''' compares three-segment dotted levels. Both CimeraStatus and SchemaLevel take part in .NET custom
''' serialization by storing the string form of their own SerializedObject under the single key
''' "BASE" and rebuilding through the SerializedObject constructor, so the value order written by
''' SerializeObject must match the indexes read back.
''' </summary>
<Serializable()>
Public Class CimeraSystemInfo
  '
  ' Database Information
  Public DBInfo_ConfigFilePath As String

  '
  ' Scheduler Manager
  Public SchedulerStatus As CimeraServiceStatus
  Public SchedulerConfig As SchedulerConfiguration
  Public SchedulerLogRecentHistory As String

  '
  ' Messaging Service
  Public MessagingStatus As CimeraServiceStatus
  Public MessagingConfig As MessagingConfiguration

  '
  ' Indexing Manager
  Public IndexingManagerError As String
  Public IndexingManagerErrorDetails As String
  Public IndexingManagerStatus As CimeraServiceStatus
  Public IndexingManagerConfig As IndexingManagerConfiguration
  Public IndexingManagerLogRecentHistory As String
  ''' <summary>
  ''' A message describing the most recent email sent by the indexing manager.
  ''' </summary>
  Public IndexingManagerEmailLogRecentHistory As String

  '
  ' Indexing Server
  Public IndexingServerStatus As CimeraServiceStatus
  Public IndexingServerConfig As IndexingServerConfiguration

  '
  ' Reporting Manager
  Public ReportingManagerError As String
  Public ReportingManagerErrorDetails As String
  Public ReportingManagerStatus As CimeraServiceStatus
  Public ReportingManagerConfig As ReportingManagerConfiguration
  Public ReportingManagerLogRecentHistory As String
  ''' <summary>
  ''' A message describing the most recent email sent by the reporting manager.
  ''' </summary>
  Public ReportingManagerEmailLogRecentHistory As String

  '
  ' Reporting Server
  Public ReportingServerStatus As CimeraServiceStatus
  Public ReportingServerConfig As ReportingServerConfiguration

End Class


<Serializable()>
Public Class CimeraStatus
  Implements System.Runtime.Serialization.ISerializable, ICimeraSerializable

  ''' <summary>
  ''' The values 0 to 5 are what SerializeObject stores and the SerializedObject constructor casts
  ''' back, so renumbering a member changes how stored statuses are read.
  ''' </summary>
  Public Enum DBStatus
    ' Aliases are ordered so that ToString still returns the original member names under Mono.
    Down = Empty
    Empty = 0
    Stopped = 1
    Started = 2
    Paused = 3
    Corrupted = 4
    ' This server's own pause; a row that says Paused was paused from outside.
    Pausing = 5
    NotRunning = Stopped
    Running = Started
  End Enum

#Region " Public Members"

  Public Status As DBStatus
  Public CacheLevel As Integer
  Public DBSchemaLevel As SchemaLevel

#End Region

#Region " Constructors "

  Public Sub New()
    '
    ' Required by .NET [Serializable]
  End Sub


#End Region

#Region " ISerializable Impl "

  ''' <summary>
  ''' Rebuilds from the string that GetObjectData wrote under "BASE", then chains to the
  ''' SerializedObject constructor so both paths share one value layout.
  ''' </summary>
  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

    '
    ' Required by .NET [Serializable]
    MyClass.New(New SerializedObject(info.GetString("BASE")))

  End Sub

  Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

    '
    ' Required by .NET [Serializable]

    info.AddValue("BASE", Me.SerializeObject().ToString, GetType(String))

  End Sub

#End Region

#Region " ICimeraSerializable Impl"

  ''' <summary>
  ''' Reads values by position: 0 is the status code, 1 the cache level, 2 the nested schema level,
  ''' matching the array order in SerializeObject.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)

    ' The status travels as text, so it is parsed to Integer before the cast; an integer outside
    ' the enum is kept as it is, without error.
    Me.Status = CType(CInt(rzSO.GetString(0)), DBStatus)
    CacheLevel = CInt(rzSO.GetString(1))
    DBSchemaLevel = New SchemaLevel(rzSO.GetSO(2))

  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

    Return New SerializedObject(Me.GetType.Name, Nothing, _
                                New Object() {Me.Status, CacheLevel, DBSchemaLevel})

  End Function

#End Region

End Class

Public Class InvalidSchemaLevelException
  Inherits Exception

  Public Sub New(ByVal rstrSchemaLevel As String)
    MyBase.New("Invalid Schema Level '" & rstrSchemaLevel & "'. Segments must be numeric e.g. 1.2.3")
  End Sub
End Class

<Serializable()>
Public Class SchemaLevel
  Implements System.Runtime.Serialization.ISerializable, ICimeraSerializable

  Private mintMetaData As Integer
  Private mintData As Integer
  Private mintMinor As Integer

#Region " Constructors "

  ''' <summary>
  ''' Accepts one to three dot-separated integers and fills missing segments with zero: "4" gives
  ''' 4.0.0 and "1.2" gives 1.2.0. Any failure, including a null or empty string or a non-numeric
  ''' segment, is rethrown as InvalidSchemaLevelException carrying the input text.
  ''' </summary>
  Public Sub New(ByVal rstrSchemaLevel As String)

    Try
      Dim lzSplit As String()
      lzSplit = rstrSchemaLevel.Split(New Char() {"."c}, 3)

      mintMetaData = CInt(lzSplit(0))
      Select Case lzSplit.Length
        Case 1
          mintData = 0
          mintMinor = 0
        Case 2
          mintData = CInt(lzSplit(1))
          mintMinor = 0
        Case 3
          mintData = CInt(lzSplit(1))
          mintMinor = CInt(lzSplit(2))
      End Select
    Catch ex As Exception
      Throw New InvalidSchemaLevelException(rstrSchemaLevel)
    End Try
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

    '
    ' Required by .NET [Serializable]
    MyClass.New(New SerializedObject(info.GetString("BASE")))

  End Sub

  Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

    info.AddValue("BASE", Me.SerializeObject().ToString, GetType(String))

  End Sub

#End Region

#Region " ICimeraSerializable Impl"

  Public Sub New(ByVal rzSO As SerializedObject)

    mintMetaData = CInt(rzSO.GetString(0))
    mintData = CInt(rzSO.GetString(1))
    mintMinor = CInt(rzSO.GetString(2))

  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

    Return New SerializedObject(Me.GetType.Name, Nothing, _
                                New Object() {mintMetaData, mintData, mintMinor})

  End Function

#End Region

  Public ReadOnly Property MetaDataLevel() As String
    Get
      Return CStr(mintMetaData)
    End Get
  End Property

  ''' <summary>
  ''' Joins the first two segments: level 1.2.3 gives "1.2".
  ''' </summary>
  Public ReadOnly Property DataLevel() As String
    Get
      Return MetaDataLevel & "." & mintData
    End Get
  End Property

  Public ReadOnly Property MetaDataSegment() As Integer
    Get
      Return mintMetaData
    End Get
  End Property

  Public ReadOnly Property DataSegment() As Integer
    Get
      Return mintData
    End Get
  End Property

  Public ReadOnly Property MinorSegment() As Integer
    Get
      Return mintMinor
    End Get
  End Property

  ''' <summary>
  ''' Full three-part form, e.g. "1.2.0" for a level parsed from "1.2".
  ''' </summary>
  Public Overrides Function ToString() As String
    Return DataLevel & "." & mintMinor
  End Function

  ''' <summary>
  ''' Compares segments most significant first and returns whichever argument is higher. For
  ''' example, 2.0.0 against 1.9.9 returns the first at the metadata step, and 1.2.3 against 1.2.5
  ''' returns the second at the minor step. Equal levels return Nothing, so callers must handle a
  ''' null result.
  ''' </summary>
  Public Shared Function FindHighestSchemaLevel(ByVal rzSchema1 As SchemaLevel, ByVal rzschema2 As SchemaLevel) As SchemaLevel
    '
    ' Compare metadata revision
    If rzSchema1.MetaDataSegment > rzschema2.MetaDataSegment Then
      Return rzSchema1
    ElseIf rzSchema1.MetaDataSegment < rzschema2.MetaDataSegment Then
      Return rzschema2
      '
      ' Metadata revision's match. Compare data revision
    ElseIf rzSchema1.DataSegment > rzschema2.DataSegment Then
      Return rzSchema1
    ElseIf rzSchema1.DataSegment < rzschema2.DataSegment Then
      Return rzschema2
      '
      ' Data revision's match. Compare minor revision
    ElseIf rzSchema1.MinorSegment > rzschema2.MinorSegment Then
      Return rzSchema1
    ElseIf rzSchema1.MinorSegment < rzschema2.MinorSegment Then
      Return rzschema2
    Else
      Return Nothing
    End If
  End Function

End Class
