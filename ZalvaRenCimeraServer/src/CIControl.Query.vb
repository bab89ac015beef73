' Runs configuration item queries against the database and turns each result row into live
' objects, and holds checks used when adding items. The first Query builds SQL with BuildQuerySql
' and converts each row with BuildCIFromRecord into results, a shared object bucket and an
' optional stem cache. It then pre-seeds link sets for skipped link keys and hands everything to
' CILinkControl.PopulateCILinkSets. The second Query hands the open reader to a CIReader instead.
' BuildQuerySql's column order and BuildCIFromRecord's fixed read positions must change together,
' and return codes above 4 are treated as failures and passed straight back.
Imports ZalvaRen.Cimera.Common

Partial Public Class CIControl

#Region "Query"
  ' *** Query construction functions

  Public Shared Function Query(ByVal rzDBAccessor As DBAccessor, _
                              ByVal rzQuery As CIQuery, _
                              ByRef rzQueryResults As LiveObjects, _
                              ByRef rzObjectBucket As LiveObjects, _
                              ByRef rzCIStems As LiveObjects, _
                              ByVal rstrAdditionalWhereCriteria As String, _
                              ByVal rzErr As ErrorInfo) As Integer
    Dim lintRC As Integer
    ' Declared outside the Try so the Finally block can close the reader on every exit path,
    ' including early returns.
    Dim lirdr As System.Data.IDataReader = Nothing
    ' Kept outside the Try so the Catch block can include the SQL text in the error, or an empty
    ' string if building the SQL itself failed.
    Dim lstrSQL As String = ""

    Try
      ' Stays 0 when IgnoreRecordLimit is set, which also switches off the cap inside the read
      ' loop.
      Dim lintLimit As Integer = 0
      'By default limit the number of records returned, unless the ignore record limit is 
      'set to true.
      If rzQuery.IgnoreRecordLimit Then
        lstrSQL = BuildQuerySql(rzDBAccessor, rzQuery, 0, "", rstrAdditionalWhereCriteria)
      Else
        'Set default limit to 500
        lintLimit = 500
        ' The MaxQueryRows app setting replaces the default only when it is numeric, so "200"
        ' gives 200 while a missing or non-numeric value keeps 500.
        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("MaxQueryRows")) Then _
          lintLimit = CInt(System.Configuration.ConfigurationManager.AppSettings("MaxQueryRows"))
        ' One extra row is requested so the loop can tell an exact fit from an overflow: with
        ' limit 500, exactly 500 rows raise nothing, but a 501st row raises CIS303.
        lstrSQL = BuildQuerySql(rzDBAccessor, rzQuery, lintLimit + 1, "", rstrAdditionalWhereCriteria)
      End If
      ' ExecuteQuery fills lirdr through its ByRef argument; the return code is checked before the
      ' reader is used.
      lintRC = rzDBAccessor.ExecuteQuery(lstrSQL, lirdr, False, "CIControl::Query", rzErr)
      If lintRC > 4 Then Return lintRC

      ' Results are always a fresh collection, while a bucket passed in by the caller is reused,
      ' so objects from several calls can accumulate in it.
      rzQueryResults = New LiveObjects
      If rzObjectBucket Is Nothing Then rzObjectBucket = New LiveObjects

      Dim lintRecordCount As Integer = 0

      Do While lirdr.Read
        'Limit the result size
        If Not rzQuery.IgnoreRecordLimit AndAlso lintLimit > 0 AndAlso lintRecordCount = lintLimit _
          Then
          rzErr.AddError(CimeraServerError.CIS303(lintLimit))
          Exit Do
        End If

        Dim lobjCI As LiveObject = Nothing
        Dim lobjCIStem As LiveObject = Nothing
        Dim lzParentObjSpec As ObjectSpec = Nothing
        ' Any of the three outputs may stay Nothing depending on the row type and detail levels,
        ' for example CIDetail ID produces no CI at all.
        BuildCIFromRecord(lirdr, rzQuery, lobjCI, lobjCIStem, lzParentObjSpec)
        If lobjCI IsNot Nothing Then
          rzQueryResults.Add(lobjCI)
        End If
        If lobjCIStem IsNot Nothing Then
          ' Stems and parent specs are added without duplicates, since several version rows of one
          ' stem, or several items with one parent, yield the same object repeatedly.
          rzObjectBucket.AddIfNotPresent(lobjCIStem)

          ' Cache the CIStem
          If (rzCIStems IsNot Nothing) AndAlso (TypeOf (lobjCIStem) Is CIStem) Then rzCIStems.AddIfNotPresent(lobjCIStem)

        End If
        If lzParentObjSpec IsNot Nothing Then
          rzObjectBucket.AddIfNotPresent(lzParentObjSpec)

        End If
        lintRecordCount += 1
      Loop
      ' The reader is closed here, before the link step runs with the same accessor; the Finally
      ' block then sees it closed and does nothing.
      lirdr.Close()

      ' Link work is done only when either the CI or the version detail level reaches Links.
      If rzQuery.CIDetail >= ge_CIDetail.Links OrElse _
        rzQuery.CIVersionDetail >= ge_CIDetail.Links Then
        'Prepare the 1ns filters
        If rzQuery.IgnoreLinkedItemsInFinalState AndAlso rzQuery.VlksToIgnoreLinkedItemsInFinalState IsNot Nothing AndAlso rzQuery.VlksToIgnoreLinkedItemsInFinalState.Count > 0 Then
          ' Each entry has the form "A|B" and is grouped by its first part; for example "T1|L1"
          ' and "T1|L2" give T1 mapped to the list L1, L2.
          Dim ldictVLK1nsToSkip As Dictionary(Of String, KeyList) = New Dictionary(Of String, KeyList)
          For Each lstrVLK As String In rzQuery.VlksToIgnoreLinkedItemsInFinalState
            Dim lstrVLKParts() As String = lstrVLK.Split("|"c)
            Dim lzVLKList As KeyList = Nothing
            If ldictVLK1nsToSkip.ContainsKey(lstrVLKParts(0)) Then
              lzVLKList = ldictVLK1nsToSkip(lstrVLKParts(0))
            Else
              lzVLKList = New KeyList
              ldictVLK1nsToSkip.Add(lstrVLKParts(0), lzVLKList)
            End If
            lzVLKList.Add(lstrVLKParts(1))
          Next
          For Each lzLiveObject As LiveObject In rzQueryResults
            If TypeOf (lzLiveObject) Is CIObject Then
              Dim lzCIObject As CIObject = DirectCast(lzLiveObject, CIObject)
              ' Builds the item type key from the CI type and whether the object is a version, so
              ' it can be matched against the first parts of the entries grouped above.
              Dim lstrCItemTypeKey As String = New ZalvaRen.Cimera.Common.ItemTypeKey(lzCIObject.CIType, TypeOf (lzCIObject) Is CIVersion).ToString
              If ldictVLK1nsToSkip.ContainsKey(lstrCItemTypeKey) Then
                Dim lzVLKs As KeyList = ldictVLK1nsToSkip(lstrCItemTypeKey)
                For Each lstrVLK As String In lzVLKs
                  Dim li1NSKey As New ValidLinkKey(lstrVLK)
                  ' Each listed link key gets a LinkSet with Viewer access added before
                  ' PopulateCILinkSets runs.
                  lzCIObject.LinkSets.Add(New LinkSet(li1NSKey, ge_AccessLevel.Viewer, True))
                Next
              End If
            End If
          Next
        End If
        ' The results, both detail levels, the final-state settings and the object bucket all go
        ' to the link population step; its return code is handled like the query's.
        lintRC = CILinkControl.PopulateCILinkSets(rzQueryResults, rzQuery.CIDetail, rzQuery.CIVersionDetail, rzQuery.IgnoreLinkedItemsInFinalState,
                                                rzQuery.VlksToIgnoreLinkedItemsInFinalState, rzObjectBucket, rzDBAccessor, rzErr)
        If lintRC > 4 Then Return lintRC
      End If

      Return 0

    Catch ex As Exception
      ' Any exception is recorded together with the SQL built so far, and the error's return code
      ' is returned to the caller.
      Return rzErr.AddError(CimeraServerError.CIS283(ex, lstrSQL))
    Finally
      If lirdr IsNot Nothing AndAlso _
        Not lirdr.IsClosed Then lirdr.Close()
    End Try

  End Function

  ''' <summary>
  ''' Streaming overload: no row limit is applied, and the open reader is handed over rather than
  ''' read here.
  ''' </summary>
  Public Shared Function Query(ByRef rzDBAccessor As DBAccessor, _
                                ByRef rzQuery As CIQuery, _
                                ByRef rzCIReader As CIReader, _
                                ByVal rstrAdditionalWhereCriteria As String, _
                                ByRef rzErr As ErrorInfo) As Integer
    Dim lintRC As Integer
    Dim lirdr As System.Data.IDataReader = Nothing

    Try
      ' A limit of 0 means no TOP or LIMIT clause, whatever IgnoreRecordLimit says.
      Dim lstrSQL As String = BuildQuerySql(rzDBAccessor, rzQuery, 0, "", rstrAdditionalWhereCriteria)
      lintRC = rzDBAccessor.ExecuteQuery(lstrSQL, lirdr, False, "CIControl::Query", rzErr)
      If lintRC > 4 Then Return lintRC

      rzCIReader = New CIReader(rzQuery, lirdr, lstrSQL)
      ' Clearing the local reference stops the Finally block from closing the reader that CIReader
      ' now holds; without it the caller would receive a closed reader.
      lirdr = Nothing

      Return 0

    Catch ex As Exception
      ' Unlike the first overload, the recorded error does not carry the SQL text.
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If lirdr IsNot Nothing AndAlso _
        Not lirdr.IsClosed Then lirdr.Close()
    End Try

  End Function

  ''' <summary>
  ''' Composes the SELECT statement; rintLimit 0 means unlimited and an empty rstrOrder selects the
  ''' default ordering.
  ''' </summary>
  Private Shared Function BuildQuerySql(ByVal rzDBAccessor As DBAccessor, _
                                        ByVal rzQuery As CIQuery, _
                                        ByVal rintLimit As Integer, _
                                        ByVal rstrOrder As String, _
                                        ByVal rstrAdditionalWhereCriteria As String) _
                                        As String

    ' These first fifteen columns sit at fixed positions 0 to 14, which BuildCIFromRecord reads by
    ' index, so both places must be changed together.
    Dim lstrSQL As String = "CIObjID,CIObjType,CIBucket,CIData,CICreated,CIUpdated,CIType,CIOwner,CIParent,OBJCIType,OBJStatus,OBJBucket,OBJCIObjSpec,OBJCIVObjSpec,CIObjSpec"
    ' The CI view is left-joined to the object view on the parent ID, giving the parent spec
    ' columns, and to the status table, giving STAFinal; left joins keep rows with no parent or
    ' status, leaving NULLs that BuildCIFromRecord checks for.
    Dim lstrFrom As String = "(" & rzDBAccessor.GetTableRef("CISVIEW") & _
                            " LEFT JOIN " & rzDBAccessor.GetTableRef("OBJVIEW") & " ON CIPARENT = OBJID)" &
                            " LEFT JOIN " & rzDBAccessor.GetTableRef("STA") & " ON CISTATUS = STAID"
    Dim lstrDefaultOrder As String = "CIName,CIVariant,CISerial"
    ' CIUserData lands at index 15 when either detail reaches Fields; BuildCIFromRecord tests the
    ' same condition to decide whether to read it.
    If rzQuery.CIDetail >= ge_CIDetail.Fields OrElse
        rzQuery.CIVersionStemDetail >= ge_CIDetail.Fields Then
      lstrSQL &= ",CIUserData"
    End If
    ' CIObjType is tested as a set of flags: either the NonVersionableCI or the Version flag adds
    ' assignee, status and file, while only the Version flag adds the version columns.
    If (rzQuery.CIObjType And CIObject.CIObjectType.NonVersionableCI) > 0 OrElse
        (rzQuery.CIObjType And CIObject.CIObjectType.Version) > 0 Then
      lstrSQL &= ",CIAssignee,CIStatus,CIFile"
      If (rzQuery.CIObjType And CIObject.CIObjectType.Version) > 0 Then
        lstrSQL &= ",CIID,CIVersionData,CIVersionCreated,CIVersionUpdated,CIVObjSpec"
        ' Version rows are ordered by version name after the stem's name, variant and serial.
        lstrDefaultOrder &= ",CIVersionName"
        If rzQuery.CIVersionDetail >= ge_CIDetail.Fields Then
          lstrSQL &= ",CIVersionUserData"
        End If
      End If
    End If

    ' The query's own criteria and the additional criteria are joined with AND; when both are
    ' empty no WHERE clause is produced.
    Dim lstrWhere As String = rzQuery.BuildSQL(rzDBAccessor)
    If lstrWhere = "" Then
      lstrWhere = rstrAdditionalWhereCriteria
    ElseIf rstrAdditionalWhereCriteria <> "" Then
      lstrWhere &= " AND " & rstrAdditionalWhereCriteria
    End If
    lstrFrom = " FROM " & lstrFrom
    ' Existing criteria are wrapped in parentheses so an OR inside them cannot escape the AND; for
    ' example "A OR B" becomes "(A OR B) AND (STAFinal is null or STAFinal=0)", and the null test
    ' keeps rows whose status join found nothing.
    If rzQuery.IgnoreItemsInFinalState Then
      If lstrWhere = "" Then
        lstrWhere = "(STAFinal is null or STAFinal=0)"
      Else
        lstrWhere = "(" & lstrWhere & ") AND (STAFinal is null or STAFinal=0)"
      End If
    End If

    If lstrWhere <> "" Then lstrWhere = " WHERE " & lstrWhere
    Dim lstrOrderBy As String
    If rstrOrder = "" Then
      lstrOrderBy = " ORDER BY " & lstrDefaultOrder
    Else
      lstrOrderBy = " ORDER BY " & rstrOrder
    End If

    ' SQLite takes a trailing LIMIT, other databases take TOP after SELECT; with limit 501 the
    ' latter gives "SELECT TOP 501 CIObjID,...".
    If rintLimit = 0 Then
      BuildQuerySql = "SELECT " & lstrSQL & lstrFrom & lstrWhere & lstrOrderBy
    ElseIf rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then
      BuildQuerySql = "SELECT " & lstrSQL & lstrFrom & lstrWhere & lstrOrderBy & " LIMIT " & CStr(rintLimit)
    Else
      BuildQuerySql = "SELECT TOP " & CStr(rintLimit) & " " & lstrSQL & lstrFrom & lstrWhere & lstrOrderBy
    End If

  End Function

  ''' <summary>
  ''' Converts the reader's current row, in BuildQuerySql's column layout, into up to three outputs;
  ''' an output that does not apply is left as the caller passed it.
  ''' </summary>
  Friend Shared Sub BuildCIFromRecord(ByVal rirdr As System.Data.IDataReader, _
                                     ByVal rzQuery As CIQuery, _
                                     ByRef rzCI As LiveObject,
                                     ByRef rzCIStem As LiveObject,
                                     ByRef rzParentObjSpec As ObjectSpec)

    Dim lintIndex As Integer
    Dim lstrOBJID As String = "" 'Object ID of retrieved CI
    Dim lintCIType As CIObject.CIObjectType
    Dim lstrCIUID As String = ""
    Dim lstrCIBucket As String = ""
    Dim lstrCIName As String = ""
    Dim lstrCIDescription As String = ""
    Dim lstrOwner As String = ""
    Dim lstrParent As String = ""
    Dim lstrCISerial As String = ""
    Dim lstrCIVariant As String = ""
    Dim lstrCICreateDate As String = ""
    Dim lstrCIUpdateDate As String = ""
    Dim lstrCIVID As String = ""
    Dim lstrCIVersionName As String = ""
    Dim lstrCIVersionDescription As String = ""
    Dim lstrCIFile As String = ""
    Dim lstrCIVCreateDate As String = ""
    Dim lstrCIVUpdateDate As String = ""
    Dim lstrCIUserData As String = ""
    Dim lstrVersionUserData As String = ""
    Dim lstrCIType As String = ""
    Dim lstrCIAssignee As String = ""
    Dim lstrCIStatus As String = ""
    Dim lstrObjSpec As String = ""
    Dim lstrCIVObjSpec As String = ""
    Dim lstrOBJStatus As String = ""
    Dim lstrOBJCIType As String = ""
    Dim lstrOBJBucket As String = ""
    Dim lstrOBJCIObjSpec As String = "" 'ObjectSpec of the CI that is this Item's parent (link parent).
    Dim lstrOBJCIVObjSpec As String = "" 'ObjectSpec of the Version that is this Item's parent (link parent).

    'Parse CI-level fields
    lstrOBJID = rirdr.GetString(0)
    ' The row's own object type decides which optional columns are read and which object is built.
    lintCIType = rirdr.GetValue(1)
    lstrCIBucket = rirdr.GetString(2)
    ' CIData holds serialized values in fixed positions: 0 name, 1 variant, 2 serial, 3 UID, 4
    ' description.
    Dim lsd As New SerializedData(rirdr.GetString(3))
    lstrCIName = lsd.Values(0)
    lstrCIVariant = lsd.Values(1)
    lstrCISerial = lsd.Values(2)
    lstrCIUID = lsd.Values(3)
    lstrCIDescription = lsd.Values(4)
    ' Created and updated times are stored as integers and turned into strings through
    ' CimeraDateTime.
    lstrCICreateDate = (New CimeraDateTime(CInt(rirdr.GetValue(4)))).ToString()
    lstrCIUpdateDate = (New CimeraDateTime(CInt(rirdr.GetValue(5)))).ToString()
    lstrCIType = rirdr.GetString(6)
    If Not rirdr.IsDBNull(7) Then lstrOwner = rirdr.GetString(7)
    If Not rirdr.IsDBNull(8) Then lstrParent = rirdr.GetString(8)
    'CIStem's Parent Object
    If Not rirdr.IsDBNull(9) Then
      lstrOBJCIType = rirdr.GetString(9)
      If Not rirdr.IsDBNull(10) Then lstrOBJStatus = rirdr.GetString(10)
      If Not rirdr.IsDBNull(11) Then lstrOBJBucket = rirdr.GetString(11)
      If Not rirdr.IsDBNull(12) Then lstrOBJCIObjSpec = rirdr.GetString(12)
      If Not rirdr.IsDBNull(13) Then lstrOBJCIVObjSpec = rirdr.GetString(13)
      rzParentObjSpec = New ObjectSpec(lstrParent, lintCIType, lstrOBJCIObjSpec,
                                             lstrOBJCIVObjSpec, lstrOBJCIType,
                                             lstrOBJBucket, lstrOBJStatus)
    End If
    If Not rirdr.IsDBNull(14) Then lstrObjSpec = rirdr.GetString(14)

    ' Optional columns start at 15 and are read in the order BuildQuerySql appends them. The
    ' query's CIObjType must include the NonVersionableCI or Version flag for every row type it can return, or
    ' these reads will be taken from the wrong columns.
    lintIndex = 15
    ' This condition must match the one in BuildQuerySql exactly, or every later index shifts by
    ' one.
    If rzQuery.CIDetail >= ge_CIDetail.Fields OrElse
        rzQuery.CIVersionStemDetail >= ge_CIDetail.Fields Then
      If rirdr.IsDBNull(lintIndex) Then
        lstrCIUserData = ""
      Else
        lstrCIUserData = rirdr.GetString(lintIndex)
      End If
      lintIndex += 1
    End If

    ' The row's actual type is used here, not the query's flags, which is why the query must
    ' request the columns for every type it can return.
    If lintCIType = CIObject.CIObjectType.NonVersionableCI OrElse
      lintCIType = CIObject.CIObjectType.Version Then

      If rirdr.IsDBNull(lintIndex) Then
        lstrCIAssignee = ""
      Else
        lstrCIAssignee = rirdr.GetString(lintIndex)
      End If
      lintIndex += 1
      ' Status is read without a null check, unlike assignee and file.
      lstrCIStatus = rirdr.GetString(lintIndex)
      lintIndex += 1
      If rirdr.IsDBNull(lintIndex) Then
        lstrCIFile = ""
      Else
        lstrCIFile = rirdr.GetString(lintIndex)
      End If
      lintIndex += 1

      ' Version columns follow in the order CIID, CIVersionData, created, updated, CIVObjSpec,
      ' then the optional version user data.
      If lintCIType = CIObject.CIObjectType.Version Then
        'Parse Version-level fields
        lstrCIVID = rirdr.GetString(lintIndex)
        lintIndex += 1
        ' Version data holds the version name at position 0 and the description at position 1.
        Dim lzSerializedVersionData As New SerializedData(rirdr.GetString(lintIndex))
        lstrCIVersionName = lzSerializedVersionData.Values(0)
        lstrCIVersionDescription = lzSerializedVersionData.Values(1)
        lintIndex += 1
        lstrCIVCreateDate = (New CimeraDateTime(CInt(rirdr.GetValue(lintIndex)))).ToString()
        lintIndex += 1
        lstrCIVUpdateDate = (New CimeraDateTime(CInt(rirdr.GetValue(lintIndex)))).ToString()
        lintIndex += 1
        If rirdr.IsDBNull(lintIndex) Then
          lstrCIVObjSpec = "" 'Backwork compatibility
        Else
          lstrCIVObjSpec = rirdr.GetString(lintIndex)
        End If
        lintIndex += 1
        ' Version
        If (rzQuery.CIVersionDetail >= ge_CIDetail.Fields) Then
          If rirdr.IsDBNull(lintIndex) Then
            lstrVersionUserData = ""
          Else
            lstrVersionUserData = rirdr.GetString(lintIndex)
          End If
        End If

      End If '.Version
    End If '.NonVersionableCI Or .Version

    ' For each row type, ID detail builds nothing, Attributes builds a lightweight ObjectSpec, and
    ' any higher level builds the full object.
    Select Case lintCIType
      Case CIObject.CIObjectType.NonVersionableCI
        'Non-versionable CI
        Select Case rzQuery.CIDetail
          Case ge_CIDetail.ID
            'Do not create an object
          Case ge_CIDetail.Attributes
            'Create empty CI with attributes
            rzCI = New ObjectSpec(lstrOBJID, lintCIType, lstrObjSpec, lstrCIType, lstrCIBucket, lstrCIStatus)
          Case Else
            'Max Data
            Dim lNewNvc As New NonVersionableCI(lstrOBJID, rzQuery.CIDetail, lstrCIUID, lstrCIBucket, lstrCIName, lstrCIDescription,
                                            lstrCISerial, lstrCIVariant, lstrCICreateDate,
                                            lstrCIUpdateDate, lstrCIFile, lstrCIType, lstrOwner, lstrParent,
                                                lstrObjSpec, lstrCIAssignee, lstrCIStatus)
            rzCI = lNewNvc
            ' User fields are deserialized at Administrator access level and skipped when the
            ' column was empty or not requested.
            If rzQuery.CIDetail >= ge_CIDetail.Fields AndAlso lstrCIUserData <> "" Then
              lNewNvc.Fields.DeSerializeUserFields(lstrCIUserData, ge_AccessLevel.Administrator)
            End If

        End Select

      Case CIObject.CIObjectType.CIStem
        'CI
        Select Case rzQuery.CIDetail
          Case ge_CIDetail.ID
            'Do not create an object
          Case ge_CIDetail.Attributes
            'Create empty CI with attributes
            rzCI = New ObjectSpec(lstrOBJID, lintCIType, lstrObjSpec, lstrCIType, lstrCIBucket, "")
          Case Else
            'Max Ci data
            Dim lNewCI As New CIStem(lstrOBJID, rzQuery.CIDetail, lstrCIUID, lstrCIBucket, lstrCIName, lstrCIDescription, lstrCISerial,
                                     lstrCIVariant, lstrCICreateDate, lstrCIUpdateDate, lstrCIType,
                                     lstrOwner, lstrParent, lstrObjSpec)
            rzCI = lNewCI
            If rzQuery.CIDetail >= ge_CIDetail.Fields AndAlso lstrCIUserData <> "" Then
              lNewCI.Fields.DeSerializeUserFields(lstrCIUserData, ge_AccessLevel.Administrator)
            End If

        End Select

      Case CIObject.CIObjectType.Version
        'Version
        'Stem of the version first
        Dim lzCIStemSpec As ObjectSpec
        ' The stem is resolved first because the version object needs its spec; at ID or
        ' Attributes detail the spec is still built for that purpose, but it is only returned as
        ' rzCIStem at Attributes.
        Select Case rzQuery.CIVersionStemDetail
          Case ge_CIDetail.ID, ge_CIDetail.Attributes
            lzCIStemSpec = New ObjectSpec(lstrCIVID, lintCIType, lstrObjSpec, lstrCIType, lstrCIBucket, "")
            If rzQuery.CIVersionStemDetail = ge_CIDetail.Attributes Then
              rzCIStem = lzCIStemSpec
            End If

          Case Else
            'Max CI data
            Dim lNewCISv As New CIStem(lstrCIVID, rzQuery.CIVersionStemDetail, lstrCIUID, lstrCIBucket, lstrCIName, lstrCIDescription,
                                      lstrCISerial, lstrCIVariant, lstrCICreateDate, lstrCIUpdateDate,
                                      lstrCIType, lstrOwner, lstrParent, lstrObjSpec)
            rzCIStem = lNewCISv
            If rzQuery.CIVersionStemDetail >= ge_CIDetail.Fields AndAlso lstrCIUserData <> "" Then
              lNewCISv.Fields.DeSerializeUserFields(lstrCIUserData, ge_AccessLevel.Administrator)
            End If
            ' The full stem is reduced to a spec so the version refers to it the same way as in
            ' the lighter cases.
            lzCIStemSpec = lNewCISv.ToObjectSpec()

        End Select

        Select Case rzQuery.CIVersionDetail
          Case ge_CIDetail.ID
            'Do not create an object
          Case ge_CIDetail.Attributes
            'Create empty Version with attributes
            rzCI = New ObjectSpec(lstrOBJID, lintCIType, lzCIStemSpec.ToString(), lstrCIVObjSpec, lstrCIType, lstrCIBucket, lstrCIStatus)
          Case Else
            'Max Version data
            Dim lNewCIV As New CIVersion(lstrOBJID, rzQuery.CIVersionDetail, lstrCIFile, lzCIStemSpec, lstrCIVObjSpec,
                                      lstrCIType, lstrCIBucket, lstrCIVersionName, lstrCIVersionDescription,
                                      lstrCIVCreateDate, lstrCIVUpdateDate, lstrCIAssignee, lstrCIStatus)
            rzCI = lNewCIV
            ' The version user data is only filled when version detail reached Fields, so a
            ' non-empty value already implies that level.
            If lstrVersionUserData <> "" Then lNewCIV.Fields.DeSerializeUserFields(lstrVersionUserData, ge_AccessLevel.Administrator)
        End Select

    End Select

  End Sub

#End Region

#Region "Add CI"
  ''' <summary>
  ''' An empty CIUID skips the check and returns 0; any row returned for a non-empty CIUID means it
  ''' is taken and yields CIS046.
  ''' </summary>
  Private Shared Function CheckUniqueCIUID(ByVal rzDBAccessor As DBAccessor, ByRef rzCIStem As CIStem, ByRef rzErr As ErrorInfo) As Integer
    'Check whether CIUID is unique within db. Not needed but nice

    Dim lirdr As System.Data.IDataReader = Nothing

    Try
      If rzCIStem.CIUID <> "" Then
        Dim lzDBRequest As DBRequest = New DBRequest_CHECK_CIUID_UNIQUE(rzDBAccessor.DbInfo,
                                                                        rzCIStem.CIUID)

        Dim lintRC As Integer = rzDBAccessor.ExecuteQueryRequest(lzDBRequest, lirdr, False, "CIControl::CheckUniqueCIUID", rzErr)
        If lintRC > 4 Then Return lintRC

        If lirdr.Read Then
          'CIUID already exists, so it can't be used for adding the CI and should return an error.
          Return rzErr.AddError(CimeraServerError.CIS046(rzCIStem.CIUID))
        End If

      End If

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If lirdr IsNot Nothing AndAlso
       Not lirdr.IsClosed Then lirdr.Close()
    End Try

  End Function

  Private Shared Function CheckValidCIUID(ByRef rzCIStem As CIStem,
                              ByRef rzErr As ErrorInfo) As Integer
    'Check whether Versions or CIs are specified with the CIUID. This is invalid for 
    'additions or updates.

    Dim lstrCIUID As String = rzCIStem.CIUID
    ' The UID string is classified by GetCIObjType; a UID that classifies as a non-versionable CI,
    ' version or CI is rejected with CIS168, and any other result passes.
    Dim leCIObjType As CIObject.CIObjectType = CIObject.GetCIObjType(lstrCIUID)
    Select Case leCIObjType 'Case of CIs and versions specified with Version or CI UID 
      Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.Version, CIObject.CIObjectType.CI
        'This is not allowed
        Return rzErr.AddError(CimeraServerError.CIS168(lstrCIUID))
    End Select

    Return 0

  End Function

  ''' <summary>
  ''' Name, variant, serial and type, plus the parent when scoped to it, are passed upper-cased, so
  ''' the match does not depend on the case the caller used.
  ''' </summary>
  Private Shared Function CheckUniqueCISpec(ByVal rzDBAccessor As DBAccessor, _
                        ByVal rzCache As Cache, _
                        ByVal rzCIStem As CIStem, _
                        ByVal rblnCheckUniqueOnlyWithinParent As Boolean,
                        ByVal rblnWarningOnly As Boolean, _
                        ByVal rzErr As ErrorInfo) As Integer
    'Check whether CI with same name, variance and type already exists.

    Dim lirdr As System.Data.IDataReader = Nothing

    Try
      Dim lzDBRequest As DBRequest = Nothing
      If rblnCheckUniqueOnlyWithinParent Then
        lzDBRequest = New DBRequest_CHECK_CI_UNIQUE(rzDBAccessor.DbInfo, _
                                    rzCIStem.CIParent.ToUpper, _
                                    rzCIStem.CIType.ToUpper, _
                                    rzCIStem.CIName.ToUpper, _
                                    rzCIStem.CIVariant.ToUpper, _
                                    rzCIStem.CISerial.ToUpper)
      Else
        lzDBRequest = New DBRequest_CHECK_CI_UNIQUE(rzDBAccessor.DbInfo, _
                                    rzCIStem.CIType.ToUpper, _
                                    rzCIStem.CIName.ToUpper, _
                                    rzCIStem.CIVariant.ToUpper, _
                                    rzCIStem.CISerial.ToUpper)
      End If
      Dim lintRC As Integer = rzDBAccessor.ExecuteQueryRequest(lzDBRequest, lirdr, False, "CIControl::CheckUniqueCISpec", rzErr)
      If lintRC > 4 Then Return lintRC
      Do While lirdr.Read
        'Do not report itself as a duplicate (may be the case for versions)
        If lirdr.GetString(0) <> rzCIStem.CIObjID Then
          'Other CI has same name, variant and type
          Dim lstrExistingObjId As String = lirdr.GetString(0)
          If rblnWarningOnly Then
            ' The first other match ends the check: warning mode records CIS231, otherwise CIS047,
            ' both naming the type by its cached display name and saying whether the scope was the
            ' parent.
            Return rzErr.AddError(CimeraServerError.CIS231(rzCache.CITypes(rzCIStem.CIType).Name,
                                          rzCIStem.CIName,
                                          rzCIStem.CIVariant,
                                          rzCIStem.CISerial,
                                          lstrExistingObjId,
                                          rblnCheckUniqueOnlyWithinParent))

          Else
            Return rzErr.AddError(CimeraServerError.CIS047(rzCache.CITypes(rzCIStem.CIType).Name,
                                          rzCIStem.CIName,
                                          rzCIStem.CIVariant,
                                          rzCIStem.CISerial,
                                          lstrExistingObjId,
                                          rblnCheckUniqueOnlyWithinParent))

          End If
        End If
      Loop
      lirdr.Close()

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If lirdr IsNot Nothing AndAlso _
       Not lirdr.IsClosed Then lirdr.Close()
    End Try

  End Function

  ''' <summary>
  ''' Returns an empty string when no owning valid link exists for the type, when the item has no
  ''' outgoing link set for it, or when every link in that set is marked for deletion; otherwise
  ''' returns the target of the first other link.
  ''' </summary>
  Private Shared Function FindParentObjectIdFromLinks(ByVal rzCIStem As CIStem, ByVal rzCache As Cache) As String
    'Look at the optional links to figure out the parent.
    'This works by finding the VLK the would hook the type under a parent - if this exists
    'and it is linked to, then we have a valid parent.

    'First, find the item type that owns this new item type
    Dim lzVLKParent As ValidLink = rzCache.ValidLinks.FindOwningParentValidLinkForItemType(rzCIStem.CIType, rzCache)
    If lzVLKParent Is Nothing Then Return ""

    'Second, find the link out instance of that owning valid item type, if it exists
    Dim lzEndPoint As New ValidLinkKey(lzVLKParent.ObjectID, ValidLink.Direction.Out)
    If Not rzCIStem.LinkSets.Exists(lzEndPoint) Then Return "" 'No link there - does not exist

    'Third, see if there is a non-delete link item in there
    For Each lzLink As CILinkData In rzCIStem.LinkSets.Item(lzEndPoint).CILinks
      ' Links marked for deletion are passed over so an item is not given a parent that is being
      ' unlinked.
      If lzLink.ChangeType <> CILinkData.LinkChange.DELETE Then
        Return lzLink.CILink.TargetObjectID
      End If
    Next

    Return ""

  End Function
#End Region


End Class
