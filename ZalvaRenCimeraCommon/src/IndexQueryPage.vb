' Holds one page of index query results, with the total hit count and a running count of hidden
' results, and serializes itself in two ways. Standard .NET serialization goes through
' GetObjectData, which stores the SerializedObject text under "BASE", and the streaming
' constructor, which parses that text and hands it to the SerializedObject constructor.
Imports System.Runtime.Serialization
Imports ZalvaRen.CimeraWeb.Common


<Serializable()>
Public Class IndexQueryPage
    Implements ISerializable
    Implements ICimeraSerializable

    Dim mzQueryResults As IndexQueryResultList
    Dim mintTotalHits As Integer
    Dim mintHiddenResultsCount As Integer

    Public Sub New(ByVal rintTotalHits As Integer)

        mzQueryResults = New IndexQueryResultList
        mintTotalHits = rintTotalHits
        mintHiddenResultsCount = 0

    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)

        ' Slots 0, 1 and 2 must match the order of the array written in SerializeObject; the two
        ' counts come back as text and are converted with CInt.
        mzQueryResults = New IndexQueryResultList(rzSO.GetSO(0))
        mintTotalHits = CInt(rzSO.GetString(1))
        mintHiddenResultsCount = CInt(rzSO.GetString(2))

    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

        Return New SerializedObject(Me.GetType.Name, Nothing,
            New Object() {mzQueryResults, mintTotalHits, mintHiddenResultsCount})

    End Function

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    Public ReadOnly Property Results As IndexQueryResultList
        Get
            Return mzQueryResults
        End Get
    End Property

    Public Function TotalHits() As Integer
        Return mintTotalHits
    End Function

    Public Function HiddenResultsCount() As Integer
        Return mintHiddenResultsCount
    End Function

    Public Sub IncrementHiddenResultsCount()
        mintHiddenResultsCount += 1
    End Sub

End Class
