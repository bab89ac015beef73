' Stores cache objects such as buckets, item types, links, valid links, life cycles, statuses,
' users, groups and roles as XML rows in the MTD table, keyed by a prefixed ID like "BKT:17".
' Loading reads every MTD row and rebuilds a typed object from the ID's prefix. Create, update and
' delete each write the MTD row, refresh the VLP or STA side tables for valid links and statuses,
' append an audit Action to the caller's Activity, and queue a reporting entry when the reporting
' database is enabled. Update and delete archive the stored row before changing it. Every function
' treats a return code above 4 as failure and returns it unchanged, and caught exceptions become
' an entry in the ErrorInfo. CacheUpdate is a read-only pair of cache level and object ID, and
' CacheUpdateList is an ArrayList whose public Add, Insert and indexer are typed to CacheUpdate.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Common.GeneralCimeraFunctions

''' <summary>
''' Has only shared functions and keeps no state, so every call passes in its database accessor and
''' error collector, and also the cache and activity where they are needed.
''' </summary>
Public Class CacheObjectControl

    ''' <summary>
    ''' This function retrieves all the cache objects from Cache DB.
    ''' </summary>
    Public Shared Function GetAllCacheObjects(rzDBAccessor As DBAccessor, ByRef rzCacheObjects As CacheObjectCollection, rzErr As ErrorInfo) As Integer

        ' Declared outside the Try so the Finally block can still reach the reader and close it
        ' when the loop throws.
        Dim rdrData As IDataReader = Nothing

        Try

            Dim strSQL As String
            Dim intRetVal As Integer

            strSQL = "SELECT MTDObjID,MTDData FROM " & rzDBAccessor.GetTableRef("MTD")

            ' ExecuteQuery fills rdrData through its ByRef argument. On a code above 4 the
            ' function returns before rzCacheObjects is replaced, so the caller's collection stays
            ' as it was.
            intRetVal = rzDBAccessor.ExecuteQuery(strSQL, rdrData, False, "CacheObjectControl::GetAllCacheObjects", rzErr)
            If intRetVal > 4 Then Return intRetVal

            ' A fresh collection is built only after the query succeeds, and the result replaces
            ' whatever the caller passed in.
            rzCacheObjects = New CacheObjectCollection

            While rdrData.Read

                Dim strObjID, strData, strType As String

                strObjID = rdrData.GetString(0)
                strData = rdrData.GetString(1)

                ' The first four characters, colon included, choose the type. IDs are built as
                ' prefix, colon, number (see CreateCacheObject), so "STA:12" yields "STA:" and
                ' becomes a Status. A row whose prefix matches no case is skipped without any
                ' error.
                strType = strObjID.Substring(0, 4)

                Select Case strType

                    Case "BKT:" 'Bucket
                        ' Each object is rebuilt from its stored XML, which is wrapped in an
                        ' XMLSerializedObject for the type's constructor.
                        rzCacheObjects.Add(New Bucket(New XMLSerializedObject(strData)))

                    Case "TYP:" 'ItemType
                        rzCacheObjects.Add(New ItemType(New XMLSerializedObject(strData)))

                    Case "LNK:" 'Link
                        rzCacheObjects.Add(New Link(New XMLSerializedObject(strData)))

                    Case "VLK:" 'ValidLink
                        rzCacheObjects.Add(New ValidLink(New XMLSerializedObject(strData)))

                    Case "LCY:" 'LifeCycle
                        rzCacheObjects.Add(New LifeCycle(New XMLSerializedObject(strData)))

                    Case "STA:" 'Status
                        rzCacheObjects.Add(New Status(New XMLSerializedObject(strData)))

                    Case "USR:" 'User
                        rzCacheObjects.Add(New User(New XMLSerializedObject(strData)))

                    Case "GRP:" 'Group
                        rzCacheObjects.Add(New Group(New XMLSerializedObject(strData)))

                    Case "ROL:" 'Role
                        rzCacheObjects.Add(New Role(New XMLSerializedObject(strData)))

                End Select

            End While

            ' Closed here on the success path. The Finally block checks IsClosed, so it only
            ' closes the reader when an exception left it open.
            rdrData.Close()

            Return 0

        Catch ex As Exception

            ' The exception is turned into a server error entry, and the code that AddError
            ' returns becomes this function's result.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        Finally

            If IsNothing(rdrData) = False Then
                If rdrData.IsClosed = False Then rdrData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' This function creates the cache object in the Cache DB.
    ''' </summary>
    Public Shared Function CreateCacheObject(rzCache As CacheBase, ByRef rzDBAccessor As DBAccessor, rzUser As User, ByRef rzActivity As Activity, ByRef rzCacheObject As CacheObject, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim intRetVal As Integer
            Dim strPrefix As String = ""
            Dim intID As Integer

            ' Select Case True runs the TypeOf tests in order and the first match wins. An object
            ' of none of these types keeps the empty prefix, so its counter key is plain "ID" and
            ' its IDs look like ":5".
            Select Case True

                Case TypeOf rzCacheObject Is Bucket
                    strPrefix = "BKT"

                Case TypeOf rzCacheObject Is ItemType
                    strPrefix = "TYP"

                Case TypeOf rzCacheObject Is Link
                    strPrefix = "LNK"

                Case TypeOf rzCacheObject Is ValidLink
                    strPrefix = "VLK"

                Case TypeOf rzCacheObject Is LifeCycle
                    strPrefix = "LCY"

                Case TypeOf rzCacheObject Is Status
                    strPrefix = "STA"

                Case TypeOf rzCacheObject Is User
                    strPrefix = "USR"

                Case TypeOf rzCacheObject Is Group
                    strPrefix = "GRP"

                Case TypeOf rzCacheObject Is Role
                    strPrefix = "ROL"

            End Select

            ' An ID is generated only when the object has none. An ID supplied by the caller is
            ' stored as it is.
            If rzCacheObject.ObjectID = "" Then

                Dim strCacheObjectID As String = ""

                Do
                    ' Each prefix has its own counter, for example "BKTID". The loop asks again
                    ' while the cache already holds the candidate. If "BKT:7" exists and the
                    ' counter returns 7, the next pass takes the following number and tries again.
                    intRetVal = NAKControl.GetNextAvailableNumber(strPrefix & "ID", rzDBAccessor, intID, rzErr)
                    If intRetVal > 4 Then Return intRetVal

                    strCacheObjectID = strPrefix & ":" & intID

                Loop While rzCache.Exists(strCacheObjectID)

                ' The ID is set before serializing, so the stored XML and the MTDObjID column
                ' carry the same ID.
                rzCacheObject.SetObjectID(strCacheObjectID)

            End If
            Dim strCacheObjectData As String = rzCacheObject.XMLSerializeObject(New CimeraXMLSerializer).OuterXml
            Dim zRequestParms As New DBRequestParmList

            ' The object ID is sent as an ANSI string and the XML as a Unicode string.
            zRequestParms.Add("MTDObjID", DbType.AnsiString, rzCacheObject.ObjectID)
            zRequestParms.Add("MTDData", DbType.String, strCacheObjectData)

            ' The steps below run in order and each failure returns at once. A failure after this
            ' point does not remove the row inserted here.
            intRetVal = rzDBAccessor.ExecuteINSERT("MTD", zRequestParms, False, "CacheObjectControl::CreateCacheObject", rzErr)
            If intRetVal > 4 Then Return intRetVal

            'Cache specific processing for Validate Links
            If TypeOf rzCacheObject Is ValidLink Then
                Dim zValidLink As ValidLink = CType(rzCacheObject, ValidLink)
                ' False means the VLP rows are deleted and then rebuilt from the valid link's
                ' current settings.
                intRetVal = MaintainVLPTable(rzDBAccessor, zValidLink, False, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Cache specific processing for Statuses
            If TypeOf rzCacheObject Is Status Then
                Dim zStatus As Status = CType(rzCacheObject, Status)
                intRetVal = MaintainSTATable(rzDBAccessor, zStatus, False, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Log the action
            Dim zFieldActions As FieldActionsList = rzCacheObject.GetAuditDetailsForCreate(rzCache)
            ' Records the create in the caller's Activity with a local-time timestamp. The action
            ' type comes from the mode and the object's type, and the unused text fields are left
            ' empty.
            Dim zAction As New Common.Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Common.Action.GetActionType(Common.Action.ActionMode.Create, rzCacheObject), rzCacheObject.ObjectID, rzCacheObject.ToString, "", "", "", "", zFieldActions)
            rzActivity.Actions.Add(zAction)

            'Add the Cache Object to the Reporting Queue
            If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled = True Then
                ' Reporting entries are queued only when the reporting database is enabled.
                ' Otherwise the change is written to MTD alone.
                intRetVal = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Add, rzCacheObject), rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            Return 0

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function

    ''' <summary>
    ''' This function updates the cache object in the Cache DB.
    ''' </summary>
    Public Shared Function UpdateCacheObject(rzCache As CacheBase, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzOriginalCacheObject As CacheObject, ByRef rzUpdatedCacheObject As CacheObject, ByRef rzErr As ErrorInfo) As Integer

        Dim intRetVal As Integer

        Try
            'Archive the Original Cache Object
            intRetVal = ArchiveCacheObject(rzOriginalCacheObject, rzDBAccessor, rzErr)
            If intRetVal > 4 Then Return intRetVal

            'Update the Cache Object in the Cache DB
            Dim strCacheObjectData As String = rzUpdatedCacheObject.XMLSerializeObject(New CimeraXMLSerializer).OuterXml
            Dim zRequestParms As New DBRequestParmList

            zRequestParms.Add("MTDData", DbType.String, strCacheObjectData)

            ' The WHERE clause matches on the original object's ID, with single quotes doubled for
            ' the SQL literal, so O'X becomes O''X. Only MTDData is set, so the stored ID never
            ' changes, even if the updated object carries a different one.
            intRetVal = rzDBAccessor.ExecuteUPDATE("MTD", zRequestParms, "MTDObjID='" & Replace(rzOriginalCacheObject.ObjectID, "'", "''") & "'", False, "CacheObjectControl::UpdateCacheObject", rzErr)
            If intRetVal > 4 Then Return intRetVal

            'Cache specific processing for Validate Links
            If TypeOf rzUpdatedCacheObject Is ValidLink Then
                Dim zValidLink As ValidLink = CType(rzUpdatedCacheObject, ValidLink)
                intRetVal = MaintainVLPTable(rzDBAccessor, zValidLink, False, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Cache specific processing for Statuses
            If TypeOf rzUpdatedCacheObject Is Status Then
                Dim zStatus As Status = CType(rzUpdatedCacheObject, Status)
                intRetVal = MaintainSTATable(rzDBAccessor, zStatus, False, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Log the action
            Dim zFieldActions As FieldActionsList = rzUpdatedCacheObject.GetAuditDetailsForUpdate(rzCache, rzOriginalCacheObject)
            ' The action type is taken from the original object, while the logged ID and text come
            ' from the updated one.
            Dim zAction As New Common.Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Common.Action.GetActionType(Common.Action.ActionMode.Update, rzOriginalCacheObject), rzUpdatedCacheObject.ObjectID, rzUpdatedCacheObject.ToString, "", "", "", "", zFieldActions)
            rzActivity.Actions.Add(zAction)

            'Add the Cache Object to the Reporting Queue
            If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled = True Then
                intRetVal = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Update, rzUpdatedCacheObject), rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            Return 0

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function

    ''' <summary>
    ''' This function deletes the cache object from the Cache DB.
    ''' </summary>
    Public Shared Function DeleteCacheObject(rzCache As CacheBase, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzCacheObject As CacheObject, ByRef rzErr As ErrorInfo) As Integer

        Try
            'Archive the Cache Object
            Dim intRetVal As Integer

            ' The row is archived before it is deleted, so its last stored state is kept.
            intRetVal = ArchiveCacheObject(rzCacheObject, rzDBAccessor, rzErr)
            If intRetVal > 4 Then Return intRetVal

            'Delete the cache object from the Cache DB
            Dim rzRequest As DBRequest = New DBRequest_DELETE_MTD(rzDBAccessor.DbInfo, rzCacheObject.ObjectID)

            ' Removes the MTD row through a request built from the object ID.
            intRetVal = rzDBAccessor.ExecuteRequest(rzRequest, False, "CacheObjectControl::DeleteCacheObject", rzErr)
            If intRetVal > 4 Then Return intRetVal

            'Cache specific processing for Validate Links
            If TypeOf rzCacheObject Is ValidLink Then
                Dim zValidLink As ValidLink = CType(rzCacheObject, ValidLink)
                ' True only removes this valid link's VLP rows and inserts none.
                intRetVal = MaintainVLPTable(rzDBAccessor, zValidLink, True, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Cache specific processing for Statuses
            If TypeOf rzCacheObject Is Status Then
                Dim zStatus As Status = CType(rzCacheObject, Status)
                intRetVal = MaintainSTATable(rzDBAccessor, zStatus, True, rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            'Log the action
            Dim zFieldActions As FieldActionsList = rzCacheObject.GetAuditDetailsForDelete(rzCache)
            Dim zAction As New Common.Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Common.Action.GetActionType(Common.Action.ActionMode.Delete, rzCacheObject), rzCacheObject.ObjectID, rzCacheObject.ToString, "", "", "", "", zFieldActions)
            rzActivity.Actions.Add(zAction)

            'Add the Cache Object to the Reporting Queue
            If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled = True Then
                intRetVal = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Delete, rzCacheObject), rzErr)
                If intRetVal > 4 Then Return intRetVal
            End If

            Return 0

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function

    ''' <summary>
    ''' This function adds the Validlink Information into the Cache DB.
    ''' </summary>
    Private Shared Function MaintainVLPTable(rzDBAccessor As DBAccessor, rzValidLink As ValidLink, rblnDeleteOnly As Boolean, rzErr As ErrorInfo) As Integer

        ' Rows are always deleted first, which makes every call a replace: create and update
        ' rebuild the rows, and delete stops after this step. There is no Try here, so exceptions
        ' reach the caller's Catch.
        Dim zRequest As New DBRequest_DELETE_VLP(rzDBAccessor.DbInfo, rzValidLink.ObjectID)
        Dim intRetVal As Integer

        'Delete the Existing VLP Table records for this Valid Link
        intRetVal = rzDBAccessor.ExecuteRequest(zRequest, False, "CacheObjectControl::MaintainVLPTable-1", rzErr)
        If intRetVal > 4 Then Return intRetVal

        If rblnDeleteOnly = True Then Return 0

        Dim zRequestParms As New DBRequestParmList

        ' OneToAny writes one row with direction "N" from Part1. AnyToAny and OneToOne write a
        ' forward "F" row from Part1 and a reverse "R" row from Part2. Any other link type keeps
        ' no VLP rows after the delete.
        Select Case rzValidLink.Type

            Case ValidLink.LinkType.OneToAny

                zRequestParms = New DBRequestParmList
                zRequestParms.Add("VLPVLKID", DbType.AnsiString, rzValidLink.ObjectID)
                zRequestParms.Add("VLPDir", DbType.AnsiStringFixedLength, "N")
                ' The ListLink flag is stored as a byte through CBoolToInt.
                zRequestParms.Add("VLPListLink", DbType.Byte, CBoolToInt(rzValidLink.Part1.ListLink))

                'Insert the Valid Link onto the VLP Table
                intRetVal = rzDBAccessor.ExecuteINSERT("VLP", zRequestParms, False, "CacheObjectControl::MaintainVLPTable-2", rzErr)
                If intRetVal > 4 Then Return intRetVal

            Case ValidLink.LinkType.AnyToAny, ValidLink.LinkType.OneToOne

                'Insert each direction as a separate row on the VLP table

                'Forward
                zRequestParms = New DBRequestParmList
                zRequestParms.Add("VLPVLKID", DbType.AnsiString, rzValidLink.ObjectID)
                zRequestParms.Add("VLPDir", DbType.AnsiStringFixedLength, "F")
                zRequestParms.Add("VLPListLink", DbType.Byte, CBoolToInt(rzValidLink.Part1.ListLink))

                intRetVal = rzDBAccessor.ExecuteINSERT("VLP", zRequestParms, False, "CacheObjectControl::MaintainVLPTable-3", rzErr)
                If intRetVal > 4 Then Return intRetVal

                'Reverse
                zRequestParms = New DBRequestParmList
                zRequestParms.Add("VLPVLKID", DbType.AnsiString, rzValidLink.ObjectID)
                zRequestParms.Add("VLPDir", DbType.AnsiStringFixedLength, "R")
                zRequestParms.Add("VLPListLink", DbType.Byte, CBoolToInt(rzValidLink.Part2.ListLink))

                intRetVal = rzDBAccessor.ExecuteINSERT("VLP", zRequestParms, False, "CacheObjectControl::MaintainVLPTable-4", rzErr)
                If intRetVal > 4 Then Return intRetVal

        End Select

        Return 0

    End Function
    ''' <summary>
    ''' This function adds the Status Information into the Cache DB.
    ''' </summary>
    Private Shared Function MaintainSTATable(rzDBAccessor As DBAccessor, rzStatus As Status, rblnDeleteOnly As Boolean, rzErr As ErrorInfo) As Integer

        ' Uses the same delete-then-insert pattern as MaintainVLPTable, keeping one STA row per
        ' status that holds its workflow and final flags.
        Dim zRequest As New DBRequest_DELETE_STA(rzDBAccessor.DbInfo, rzStatus.ObjectID)
        Dim intRetVal As Integer

        'Delete the Existing STA Table records for this Status
        intRetVal = rzDBAccessor.ExecuteRequest(zRequest, False, "CacheObjectControl::MaintainSTATable-1", rzErr)
        If intRetVal > 4 Then Return intRetVal

        If rblnDeleteOnly = True Then Return 0

        Dim zRequestParms As New DBRequestParmList
        zRequestParms = New DBRequestParmList
        zRequestParms.Add("STAID", DbType.AnsiString, rzStatus.ObjectID)
        zRequestParms.Add("STAWorkflow", DbType.Byte, CBoolToInt(rzStatus.IsWorkFlow))
        zRequestParms.Add("STAFinal", DbType.Byte, CBoolToInt(rzStatus.IsFinal))

        'Insert the Status onto the STA Table
        intRetVal = rzDBAccessor.ExecuteINSERT("STA", zRequestParms, False, "CacheObjectControl::MaintainSTATable-2", rzErr)
        ' The insert's code is returned directly, so a code from 1 to 4 reaches the caller
        ' unchanged instead of becoming 0.
        Return intRetVal

    End Function

    ''' <summary>
    ''' This function adds the Cache into the Archive table in the Cache DB.
    ''' </summary>
    Private Shared Function ArchiveCacheObject(ByRef rzCacheObject As CacheObject, rzDBAccessor As DBAccessor, ByRef rzErr As ErrorInfo) As Integer

        ' The archive request is built from the object ID alone. With no Try here, exceptions
        ' surface in the calling function's Catch.
        Dim rzRequest As DBRequest = New DBRequest_ARCHIVE_MTD(rzDBAccessor.DbInfo, rzCacheObject.ObjectID)
        Dim intRetVal As Integer

        intRetVal = rzDBAccessor.ExecuteRequest(rzRequest, False, "CacheObjectControl::ArchiveCacheObject", rzErr)
        If intRetVal > 4 Then Return intRetVal

        Return 0

    End Function

End Class

''' <summary>
''' Holds a cache level and a cached object ID, both set only by the constructor and exposed
''' read-only.
''' </summary>
Public Class CacheUpdate

    Private mintCacheLevel As Integer
    Private mstrCachedObjectID As String

    Public Sub New(ByVal rintCacheLevel As Integer, ByVal rstrCachedObjectID As String)

        mintCacheLevel = rintCacheLevel
        mstrCachedObjectID = rstrCachedObjectID

    End Sub

    ReadOnly Property CacheLevel() As Integer
        Get
            Return mintCacheLevel
        End Get
    End Property

    ReadOnly Property CachedObjectID() As String
        Get
            Return mstrCachedObjectID
        End Get
    End Property

End Class

''' <summary>
''' An ArrayList of CacheUpdate entries. Its public Add and Insert accept only CacheUpdate, and its
''' indexer returns items already cast.
''' </summary>
Public Class CacheUpdateList
    Inherits ArrayList

    ' Override the .Add() method of the ArrayList
    ' to ensure we only add correctly typed objects
    Private Overloads Sub Add(ByRef obj As Object)
    End Sub

    Public Overloads Sub Add(ByRef rzCacheUpdate As CacheUpdate)
        MyBase.Add(rzCacheUpdate)
    End Sub

    ' Override the .Insert() method of the ArrayList
    ' to ensure we only add correctly typed objects
    Private Overloads Sub Insert(ByVal index As Integer, ByRef obj As Object)
    End Sub

    Public Overloads Sub Insert(ByVal rintPos As Integer, ByRef rzCacheUpdate As CacheUpdate)
        MyBase.Insert(rintPos, rzCacheUpdate)
    End Sub

    ' Override the default Item Property of the ArrayList
    ' to make sure it only returns object of our Type
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As CacheUpdate
        Get
            ' The cast fails at read time if an item that is not a CacheUpdate got into the list
            ' through another inherited ArrayList member.
            Return CType(MyBase.Item(rintIndex), CacheUpdate)
        End Get
    End Property
End Class
