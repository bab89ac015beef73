Imports System.Runtime.Serialization

''' <summary>
''' This specifies the reason text that gets associated with the actual activity that gets
''' done. There are a few pre-defined ReasonInfo classes to handle the standard activities.
''' </summary>
<Serializable()>
Public Class ReasonInfo
    Implements ISerializable
    Implements ICimeraSerializable

    Private mstrReasonText As String
    Private mzReasonCIInfos As SimpleObjectSpecs

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(ByVal rstrReasonText As String)
        Me.New(rstrReasonText, New SimpleObjectSpecs)
    End Sub

    Public Sub New(ByVal rstrReasonText As String, ByVal rzReasonCIInfos As SimpleObjectSpecs)
        mstrReasonText = rstrReasonText
        mzReasonCIInfos = rzReasonCIInfos
    End Sub

    ''' <summary>
    ''' Returns the other argument itself, not a copy, when one is Nothing. Returns Nothing when
    ''' both are. Otherwise it builds a new object and leaves both inputs unchanged.
    ''' </summary>
    Public Shared Function Merge(ByVal rzReasonInfo1 As ReasonInfo, ByVal rzReasonInfo2 As ReasonInfo) As ReasonInfo
        Dim rzMergedReasonInfo As New ReasonInfo
        Dim rzStrings As New Strings

        If rzReasonInfo1 Is Nothing Then
            Return rzReasonInfo2
        ElseIf rzReasonInfo2 Is Nothing Then
            Return rzReasonInfo1
        End If

        ' The first text comes before the second.
        rzStrings.Add(rzReasonInfo1.ReasonText)
        rzStrings.Add(rzReasonInfo2.ReasonText)
        rzMergedReasonInfo.ReasonText = rzStrings.ToStringCRLF

        ' All CI specs from the first are taken, then only those from the second that are not
        ' already present.
        rzMergedReasonInfo.ReasonCIInfos.Add(rzReasonInfo1.ReasonCIInfos)
        rzMergedReasonInfo.ReasonCIInfos.AddIfNotPresent(rzReasonInfo2.ReasonCIInfos)

        Return rzMergedReasonInfo
    End Function

#Region "Serialization"

    ''' <summary>
    ''' The whole object travels as one string under "BASE", which GetObjectData writes.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' the deserialization constructor
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        mstrReasonText = rzSO.GetString(0)
        mzReasonCIInfos = New SimpleObjectSpecs(rzSO.GetSO(1))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrReasonText, mzReasonCIInfos)
    End Function

    ''' <summary>
    ''' Populate a SerializationInfo object with the data needed to serialize the target
    ''' object.
    ''' </summary>
    ''' <param name="info">The SerializationInfo to populate with data.</param>
    ''' <param name="context">The destination context for the serialization.</param>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' The key "BASE" must match the deserialization constructor.
        info.AddValue("BASE", SerializeObject.ToString, GetType(String)) 'add values to info
    End Sub

#End Region

    Public Property ReasonText() As String
        Get
            Return mstrReasonText
        End Get
        Set(ByVal rstrReasonText As String)
            mstrReasonText = rstrReasonText
        End Set
    End Property

    Public ReadOnly Property ReasonCIInfos() As SimpleObjectSpecs
        Get
            Return mzReasonCIInfos
        End Get
    End Property

End Class
