' Holds RelatedQueryParameters keyed by RelatedQueryID and runs bulk operations over them once the
' related queries have produced results. It merges every related result set into one list, empties
' the sets flagged as intermediary, and can empty the base query's results when any member marks
' them as intermediary. A debugging formatter writes the base and related results as text,
' resolving item, type and link IDs to names through a cache when one is given. Running
' RemoveAllIntermediateResults before GetAllRelatedQueryResults leaves the cleared sets out of the
' merged list.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<Serializable()> _
Public Class RelatedQueryParametersCollection
    Inherits SerializableKeyedCollectionBase

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#End Region

#Region "Serializing Methods"

    ''' <summary>
    ''' Restores one member and keys it by RelatedQueryID through Add.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(New RelatedQueryParameters(rzSO))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

#End Region

#Region "Method To Add a RelatedQueryParameters To the Collection"

    ''' <summary>
    ''' Returns the same instance it was given, so a caller can add and keep working with it in one
    ''' expression.
    ''' </summary>
    Public Function Add(rzRelatedQueryParameters As RelatedQueryParameters) As RelatedQueryParameters
        AddItem(rzRelatedQueryParameters, rzRelatedQueryParameters.RelatedQueryID)
        Return rzRelatedQueryParameters
    End Function

    Public Sub AddReplace(rzRelatedQueryParameters As RelatedQueryParameters)
        AddReplaceItem(rzRelatedQueryParameters, rzRelatedQueryParameters.RelatedQueryID)
    End Sub

    ''' <summary>
    ''' Creates parameters from a bare ID and refuses a duplicate with
    ''' RelatedQueryParametersException, naming the ID. The existence check uses the ID as read back
    ''' from the new object.
    ''' </summary>
    Public Function Add(rstrRelatedQueryID As String) As RelatedQueryParameters
        Dim lzRelatedQueryParameters As New RelatedQueryParameters(rstrRelatedQueryID)

        If Exists(lzRelatedQueryParameters.RelatedQueryID) = True Then
            Throw New RelatedQueryParametersException("Error attempting to add RelatedQueryParameters '" & lzRelatedQueryParameters.RelatedQueryID & "' to the RelatedQueryParametersCollection. A RQP with that ID already exists.")
        Else
            Me.Add(lzRelatedQueryParameters)
            Return lzRelatedQueryParameters
        End If
    End Function

#End Region

#Region "Gets the Collection Item Given the Index or the RQP ID"

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As RelatedQueryParameters
        Get
            Return DirectCast(MyBase.GetItem(rintIndex), RelatedQueryParameters)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As RelatedQueryParameters
        Get
            Return DirectCast(MyBase.GetItem(rstrObjID), RelatedQueryParameters)
        End Get
    End Property

#End Region

#Region "Get All Results Methods"

    ''' <summary>
    ''' Only related results are gathered here, not the base query's results. AddIfNotPresent keeps
    ''' an item that appears in several sets only once.
    ''' </summary>
    Public Function GetAllRelatedQueryResults() As LiveObjects
        Dim lzLiveObjects As New Common.LiveObjects

        For Each lzRelatedQueryParameters As RelatedQueryParameters In Me
            lzLiveObjects.AddIfNotPresent(lzRelatedQueryParameters.RelatedQueryResults)
        Next

        Return lzLiveObjects
    End Function

#End Region

#Region "Remove All Intermediate Results"

    ''' <summary>
    ''' Both clearings change lists in place. The base results belong to the caller, so the caller's
    ''' list is emptied as soon as any one member sets the base-intermediary flag, while the related
    ''' queries keep their own results.
    ''' </summary>
    Public Sub RemoveAllIntermediateResults(ByVal rzBaseQueryResults As Common.LiveObjects)
        Dim lzRelatedQueryParameters As RelatedQueryParameters

        For Each lzRelatedQueryParameters In Me

            If lzRelatedQueryParameters.IsIntermediary_DoNotReturnResults = True Then
                lzRelatedQueryParameters.RelatedQueryResults.RemoveAll()
            End If

            If lzRelatedQueryParameters.BaseQueryResultsAreIntermediary_DoNotReturnResults = True Then
                rzBaseQueryResults.RemoveAll() 'We only have the original query in the RQPC, this causes the Base Query to return empty results, but the related queries respect the valid links and still return results.
            End If

        Next

    End Sub

#End Region

#Region "PrintRQP (Used for Debugging)"

    ''' <summary>
    ''' The text begins with the current time. The base section appears only when rzQueryResults is
    ''' given, and the base is reported as intermediate if any member flags it, which is the same
    ''' rule RemoveAllIntermediateResults uses. If anything fails part-way, the text built so far is
    ''' returned with the error details appended.
    ''' </summary>
    Public Function FormatRQPsToString(ByVal rzQueryResults As LiveObjects, ByVal rzCache As CacheBase) As String
        Dim lstrResultDetails As String = Now & vbCrLf & vbCrLf

        Try
            If Not rzQueryResults Is Nothing Then
                lstrResultDetails += "_________________________________________________________" & vbCrLf
                lstrResultDetails += "Base Query" & vbCrLf

                Dim lblnBaseQueryResultsAreIntermediate As Boolean = False
                For Each lzRQP As RelatedQueryParameters In Me
                    If lzRQP.BaseQueryResultsAreIntermediary_DoNotReturnResults Then lblnBaseQueryResultsAreIntermediate = True
                Next
                lstrResultDetails += "Base Query is Intermediate, don't return results : " & lblnBaseQueryResultsAreIntermediate.ToString & vbCrLf

                lstrResultDetails += "Base Query Items Returned : " & rzQueryResults.Count & vbCrLf
                For Each lzCI As Common.CIObject In rzQueryResults
                    lstrResultDetails += ItemToString(lzCI, rzCache)
                Next
                lstrResultDetails += vbCrLf
            End If

            For Each lzRQP As RelatedQueryParameters In Me
                lstrResultDetails += "_________________________________________________________" & vbCrLf
                lstrResultDetails += "ID : " & lzRQP.RelatedQueryID & vbCrLf
                lstrResultDetails += "Items Related to : " & lzRQP.SelectItemsRelatedTo_RelatedQueryID & vbCrLf
                lstrResultDetails += "Intermediate, don't return results : " & lzRQP.IsIntermediary_DoNotReturnResults.ToString & vbCrLf
                lstrResultDetails += "ValidLink Keys   : " & Me.ValidLinksToString(lzRQP.GetItemsRelatedByValidLinkKeys, rzCache)
                lstrResultDetails += "Item Types       : " & Me.ItemTypesToString(lzRQP.RestrictToItemsOfItemTypes, rzCache)
                lstrResultDetails += "Items Returned   : " & lzRQP.RelatedQueryResults.Count & vbCrLf
                For Each lzCI As Common.CIObject In lzRQP.RelatedQueryResults
                    lstrResultDetails += ItemToString(lzCI, rzCache)
                Next
            Next

            Return lstrResultDetails
        Catch ex As Exception
            lstrResultDetails += vbCrLf & vbCrLf & "PrintRQP Unhandled Exception:" & vbCrLf & CimeraError.CIM001(ex).ToString
            Return lstrResultDetails
        End Try

    End Function

    ''' <summary>
    ''' Without a cache, the item's raw ToString text is used. With a cache, object references
    ''' inside that text are resolved first.
    ''' </summary>
    Private Shared Function ItemToString(ByVal rzItem As CIObject, ByVal rzCache As CacheBase) As String
        If rzCache Is Nothing Then
            Return "(" & rzItem.ObjectID & ") " & vbTab & rzItem.ToString & vbCrLf
        Else
            Return "(" & rzItem.ObjectID & ") " & vbTab & rzCache.ResolveObjectReferences(rzItem.ToString) & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' An empty list prints only a line break. Otherwise it prints the type names followed by the
    ''' raw IDs in parentheses.
    ''' </summary>
    Private Shared Function ItemTypesToString(ByVal rzItemTypeIDs As KeyList, ByVal rzCache As CacheBase) As String
        If rzItemTypeIDs.Count = 0 Then Return vbCrLf
        If rzCache Is Nothing Then Return rzItemTypeIDs.ToString & vbCrLf
        Return rzCache.CITypes.GetItemTypeNames(rzItemTypeIDs).ToString & " (" & rzItemTypeIDs.ToString & ")" & vbCrLf
    End Function

    ''' <summary>
    ''' Each key string is parsed to get its link Id. Ids unknown to the cache add no name but still
    ''' appear in the raw list, and keys sharing one Id contribute a single name.
    ''' </summary>
    Private Shared Function ValidLinksToString(ByVal rzValidLinkKeys As KeyList, ByVal rzCache As CacheBase) As String
        If rzCache Is Nothing Then Return rzValidLinkKeys.ToString & vbCrLf

        Dim lzStrings As New Strings
        For Each lstrVLK As String In rzValidLinkKeys
            Dim lzVLK As New ValidLinkKey(lstrVLK)
            If rzCache.ValidLinks.Exists(lzVLK.Id) Then lzStrings.AddIfNotPresent(rzCache.ValidLinks(lzVLK.Id).Name)
        Next

        Return lzStrings.ToString & " (" & rzValidLinkKeys.ToString & ")" & vbCrLf
    End Function

#End Region

End Class
