''' <summary>
''' Stores a collection of CIObjects which are currently held in the Windows Clipboard.
''' </summary>
Public Class CimeraClipboard

#Region "Properties"
    Private mzClipboardCIObjects As Common.LiveObjects

    ''' <summary>
    ''' The session runs the server query for the ID overloads.
    ''' </summary>
    Private mzSession As Session
#End Region

    Public Sub New(ByRef rzSession As Session)
        mzSession = rzSession

        Initialise()
    End Sub

    Private Sub Initialise()
        mzClipboardCIObjects = New Common.LiveObjects
    End Sub

    ''' <summary>
    ''' Add a CIObject to the collection. Does not check whether the CIObject is already in the collection.
    ''' </summary>
    ''' <param name="rzCIObject">The CIObject to add to the clipboard.</param>
    ''' <remarks>Does not check whether the CIObject is already in the collection.</remarks>
    Public Sub Add(ByRef rzCIObject As Common.CIObject)
        mzClipboardCIObjects.Add(rzCIObject)
    End Sub

    ''' <summary>
    ''' Appends every object as given. Unlike the ID overloads, it makes no duplicate check, so the
    ''' clipboard can end up holding the same object twice.
    ''' </summary>
    Public Sub Add(ByRef rzCIObjects As Common.LiveObjects)
        For Each lzCIObject As Common.CIObject In rzCIObjects
            mzClipboardCIObjects.Add(lzCIObject)
        Next
    End Sub

    ''' <summary>
    ''' Add a CIObject to the clipboard from its Object ID. Checks whether the CIObject is already in the clipboard.
    ''' </summary>
    ''' <param name="rzErr">Returns specific error information.</param>
    ''' <returns>Return code. 0 = Success, >0 is standard Cimera UI error</returns>
    ''' <remarks>Checks whether the CIObject is already in the collection.</remarks>
    Public Function Add(ByRef rstrObjectID As String, ByRef rzErr As Common.ErrorInfo) As Integer
        ' A single ID is wrapped in a KeyList so it goes through the same query and duplicate
        ' check as a list of IDs.
        Dim lzObjectIDs As New Common.KeyList(rstrObjectID)

        ' Add the CIObject to the clipboard
        Return Add(lzObjectIDs, rzErr)

    End Function

    ''' <summary>
    ''' Add a CIObjects to the clipboard from its Object IDs. Checks whether the CIObjects are already in the clipboard.
    ''' </summary>
    ''' <param name="rzErr">Returns specific error information.</param>
    ''' <returns>Return code. 0 = Success, >0 is standard Cimera UI error</returns>
    ''' <remarks>Checks whether the CIObject is already in the collection.</remarks>
    Public Function Add(ByRef rzObjectIDs As Common.KeyList, ByRef rzErr As Common.ErrorInfo) As Integer
        ' An empty ID list returns success without querying the server.
        If rzObjectIDs.Count = 0 Then Return 0

        ' Build a query to fetch CIObjects for each Object ID
        Dim lzQuery As Common.CIQuery = Common.QueryLibrary.BuildQuery_ItemsFromIDs_PLPLPL(rzObjectIDs)

        Dim lzResult As Common.LiveObjects = Nothing
        Dim lzAssocLibrary As Common.LiveObjects = Nothing

        ' Query the Index Query Server to get the relevant CIObjects
        Dim lintRetCode As Integer = mzSession.Query(lzQuery, lzResult, lzAssocLibrary, rzErr)
        ' Only return codes above 4 stop the add. Codes 0 to 4 still add whatever the query
        ' returned, and the caller then gets 0, so a code from 1 to 4 is not passed on.
        If lintRetCode > 4 Then
            Return lintRetCode
        Else
            For Each lzCIObject As Common.CIObject In lzResult
                '  Add it to the clipboard unless it already exists in it
                mzClipboardCIObjects.AddIfNotPresent(lzCIObject)
            Next lzCIObject

            Return 0
        End If
    End Function

    ''' <summary>
    ''' The number of Live Objects present in the Clipboard.
    ''' </summary>
    Public Function Count() As Integer
        Return mzClipboardCIObjects.Count
    End Function

    ''' <summary>
    ''' Clears the clipboard.
    ''' </summary>
    Public Sub EmptyClipboard()
        ' Replaces the collection with a new empty one rather than removing items from the current
        ' one.
        mzClipboardCIObjects = New Common.LiveObjects
    End Sub

    ''' <summary>
    ''' Returns the CIObjects held in the clipboard.
    ''' </summary>
    Public Function GetCIObjects() As Common.LiveObjects
        Return mzClipboardCIObjects
    End Function

    Public Function GetCIObject(ByVal rstrObjID As String) As Common.CIObject
        Return mzClipboardCIObjects.GetLiveObject(rstrObjID)
    End Function

    Public Function GetCIObject(ByVal rintIndex As Integer) As Common.CIObject
        Return mzClipboardCIObjects.GetLiveObject(rintIndex)
    End Function

End Class
