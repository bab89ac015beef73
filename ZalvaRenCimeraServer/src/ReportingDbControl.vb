' Keeps a reporting database that mirrors the main database in flat relational form: one table for
' each item type, a second table for each versionable type, one table for each valid link, and
' views that join each type's table to its ancestor tables. The nested builder drops and
' re-creates the whole reporting schema, then bulk-copies metadata, items, versions and links. The
' shared methods keep that copy current afterwards by inserting and deleting rows, rewriting
' stored display names and altering tables, columns and views as types, fields and links change.
' Table columns come from AddColumn and row values from GetInsertFieldParms, which switch over
' field types in step, so a field type must be handled alike in both. Every database call returns
' an integer result; a result above 4 ends the operation and is handed straight back to the
' caller.
Imports System.Text
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Utilities

''' <summary>
''' Holds shared helpers only, apart from the nested builder, so callers pass in the cache, accessor
''' or administrator that each operation needs instead of sharing state through the class.
''' </summary>
Public Class ReportingDbControl

#Region " Constants "

  Public Const PrimaryKeySuffix As String = "_PK"

  ''' <summary>
  ''' Appended to "TYP:$VER" in AddViewColumn to name the source that the object id column of a
  ''' version view is read from.
  ''' </summary>
  Public Const VersionableColumnSuffix As String = "#V"

#End Region

  ''' <summary>
  ''' Wraps one full rebuild of the reporting database and reports its progress through the
  ''' RebuildProgress event; it keeps only the database set and the schema file path given to its
  ''' constructor.
  ''' </summary>
  Public Class ReportingDbBuilder

#Region " Delegagates "

    ''' <summary>
    ''' Handlers get a phase text, an activity text, the rebuild's shared stopwatch and a
    ''' copied/total pair; during setup and teardown both counts are passed as 0, and only the copy
    ''' phases send real numbers.
    ''' </summary>
    Public Delegate Sub RebuildProgressEventHandler(ByVal rstrPhase As String,
                                                    ByVal rstrActivity As String,
                                                    ByVal rzStopwatch As DateAndTime.StopWatch,
                                                    ByVal rintCopyProgress As Integer,
                                                    ByVal rintCopyTotal As Integer)

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised on the thread running BuildReportingDb, so a handler that updates a user interface
    ''' must marshal the call itself.
    ''' </summary>
    Public Event RebuildProgress As RebuildProgressEventHandler

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Supplies both the main and the reporting database info used to open the two accessors during
    ''' a rebuild.
    ''' </summary>
    Private mzCimeraDb As CimeraDb
    ''' <summary>
    ''' Path handed to DBSchema.LoadSchema together with the schema level read from the main
    ''' database's system status.
    ''' </summary>
    Private mstrReportingSchemaPath As String

#End Region

#Region " Constructors / Destructors "

    Public Sub New(ByVal rzCimeraDb As CimeraDb,
                   ByVal rstrReportingSchemaPath As String)

      mzCimeraDb = rzCimeraDb
      mstrReportingSchemaPath = rstrReportingSchemaPath

    End Sub
#End Region

#Region " ReportingDbControl "

    ''' <summary>
    ''' Deletes all existing ItemTypeReportingDb and ValidLinkNonVersionReportingDb Views and Tables from the Reporting DB, re-creates them and populates every item with current data.
    ''' </summary>
    ''' <param name="rzErr">The ErrorInfo object for error handling</param>
    Public Function BuildReportingDb(ByVal rzErr As ErrorInfo) As Integer

      Dim lzMainDbAccessor As DBAccessor = Nothing
      Dim lzReportingDbAccessor As DBAccessor = Nothing

      ' The Finally block below disconnects both accessors and rolls back any open transaction, so
      ' every early Return here leaves neither connection open.
      Try

        ' One stopwatch is created for the whole rebuild and passed with every progress event, so
        ' handlers can show elapsed time across all phases.
        Dim lzReportingDbStopwatch As DateAndTime.StopWatch = New DateAndTime.StopWatch

        RaiseEvent RebuildProgress("Connecting to databases...", "", lzReportingDbStopwatch, 0, 0)

        'Create the Main Db accessor and a cache object
        lzMainDbAccessor = New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.Update)
        ' The cache supplies the item types, valid links and links that drive both the schema
        ' build and the row copy below, so it must start before anything else is read.
        Dim lzMainDbCache = New Cache(mzCimeraDb)
        Dim lintResult As Integer = lzMainDbCache.Start(lzMainDbAccessor, rzErr)
        ' A result above 4 means failure and is returned at once; the same check follows every
        ' call in this method.
        If lintResult > 4 Then Return lintResult

        'Get the SystemStatus so we can find out what database schema and cache levels are expected
        Dim lzSystemStatus As CimeraStatus = Nothing
        ' The system status supplies the schema level, used both to load the schema and later to
        ' stamp the reporting status.
        lintResult = SystemStatusControl.GetSystemStatus(lzMainDbAccessor, lzSystemStatus, rzErr)
        If lintResult > 4 Then Return lintResult

        'Create the required reporting db schema and apply it to the reporting db
        lzReportingDbAccessor = New DBAccessor(mzCimeraDb.ReportingDb, DBAccessor.ConnectionMode.Update)
        lintResult = lzReportingDbAccessor.Connect(rzErr)
        If lintResult > 4 Then Return lintResult

        'Load the latest schema
        Dim lzReportingDbSchema As DBSchema = Nothing
        ' Loads the fixed part of the reporting schema; the per-type and per-link tables and views
        ' below are added to this object in memory before anything touches the reporting database.
        lintResult = DBSchema.LoadSchema(mstrReportingSchemaPath, lzSystemStatus.DBSchemaLevel, lzReportingDbSchema, rzErr)
        If lintResult > 4 Then Return lintResult

        'Add the tables, views and columns
        Dim lintCount As Integer = lzMainDbCache.CITypes.Count
        ' CITypes is read with a 1-based index here, so the loop runs from 1 to Count inclusive.
        For lintIndex As Integer = 1 To lintCount

          'Get the current item type
          Dim lzItemType As ItemType = lzMainDbCache.CITypes.GetTypeDef(lintIndex)

          'Add current table and view to schema
          lzReportingDbSchema.Tables.Add(ReportingDbControl.BuildReportingTableForItemType(lzItemType))

          'If versionable add version table and view
          If lzItemType.IsVersionable Then
            ' A versionable type gets a second table that holds its version rows, separate from
            ' its item table.
            lzReportingDbSchema.Tables.Add(ReportingDbControl.BuildReportingTableForItemTypeVersion(lzItemType))
          End If

        Next

        'Add Valid Link views to schema
        For Each lzValidLink As ValidLink In lzMainDbCache.ValidLinks
          ' Each valid link gets its own table whose extra columns come from the field definitions
          ' of the link it refers to.
          lzReportingDbSchema.Tables.Add(ReportingDbControl.BuildReportingTableForValidLink(lzValidLink, lzMainDbCache.Links(lzValidLink.LinkObjectID)))
        Next

        'Add Item views
        Dim lintItemTypeCount As Integer = lzMainDbCache.CITypes.Count
        ' Views are added only after every table is in the schema, because each view joins its
        ' type's table to the tables of its parent types.
        For lintIndex = 1 To lintItemTypeCount

          'Get the current item type
          Dim lzItemType As ItemType = lzMainDbCache.CITypes.BuiltItemTypes(lintIndex)

          'Exclude Snapshots from the view
          If Not lzItemType.IsRoot AndAlso lzMainDbCache.CITypes.Item(lzItemType.ObjectID).Category <> ItemType.CategoryType.Snapshot Then

            lzReportingDbSchema.Views.Add(ReportingDbControl.BuildReportingViewForItemType(lzItemType, lzMainDbCache, mzCimeraDb.ReportingDb))

            'If versionable add version view
            If lzItemType.IsVersionable Then
              lzReportingDbSchema.Views.Add(ReportingDbControl.BuildReportingViewForItemTypeVersion(lzItemType, lzMainDbCache, mzCimeraDb.ReportingDb))
            End If

          End If

        Next

        'Get the Root Link FieldDefs so we can included them in all valid link views
        Dim lzRootLink As Link = lzMainDbCache.Links("LNK:$ROOT")

        'Add new Valid Link views to schema
        For Each lzValidLink As ValidLink In lzMainDbCache.ValidLinks
          lzReportingDbSchema.Views.Add(ReportingDbControl.BuildReportingViewForValidLink(lzValidLink, lzRootLink, lzMainDbCache))
        Next

        'Drop all exisitng views and tables in Reporting DB
        RaiseEvent RebuildProgress("Removing existing reporting schema...", "", lzReportingDbStopwatch, 0, 0)
        ' Views are dropped before tables, because a view depends on the tables it selects from.
        Dim lzReportingDbAdmin As DBAdministrator = New DBAdministrator(lzReportingDbAccessor)
        lintResult = lzReportingDbAdmin.DropAllViewsInDatabase(rzErr)
        If lintResult > 4 Then Return lintResult
        lintResult = lzReportingDbAdmin.DropAllTablesInDatabase(rzErr)
        If lintResult > 4 Then Return lintResult

        'Create reporting db schema
        RaiseEvent RebuildProgress("Creating reporting tables...", "", lzReportingDbStopwatch, 0, 0)
        ' Tables are created before views for the same reason, so each view finds its joined
        ' tables already present.
        lintResult = lzReportingDbAdmin.CreateAllTablesInSchema(lzReportingDbSchema, rzErr)
        If lintResult > 4 Then Return lintResult
        RaiseEvent RebuildProgress("Creating reporting views...", "", lzReportingDbStopwatch, 0, 0)
        lintResult = lzReportingDbAdmin.CreateAllViewsInSchema(lzReportingDbSchema, rzErr)
        If lintResult > 4 Then Return lintResult

        'Get the Metadata count
        RaiseEvent RebuildProgress("Getting Metadata item count...", "", lzReportingDbStopwatch, 0, 0)
        ' The four counts read below only size the progress totals; copying does not depend on
        ' them.
        Dim lstrSql As String = " SELECT Count(*) FROM " & lzMainDbAccessor.GetTableRef("MTD")
        Dim lzReader As IDataReader = Nothing
        lintResult = lzMainDbAccessor.ExecuteQuery(lstrSql, lzReader, False, "Form_Databases::RebuildReportingDb", rzErr)
        If lintResult > 4 Then Return lintResult
        lzReader.Read()
        Dim lintMetadataCount As Integer = lzReader.GetValue(0)
        lzReader.Close()

        'Get the Item count
        RaiseEvent RebuildProgress("Getting Item count...", "", lzReportingDbStopwatch, 0, 0)
        ' Rows in the CIV table whose object id does not start with "CIV:" are counted as items,
        ' and those that do are counted as versions in the next query.
        lstrSql = " SELECT Count(*) FROM " & lzMainDbAccessor.GetTableRef("CIV") & " WHERE CIOBJID NOT LIKE 'CIV:%'"
        lintResult = lzMainDbAccessor.ExecuteQuery(lstrSql, lzReader, False, "Form_Databases::RebuildReportingDb", rzErr)
        If lintResult > 4 Then Return lintResult
        lzReader.Read()
        Dim lintItemCount As Integer = lzReader.GetValue(0)
        lzReader.Close()

        'Get the Item Version count
        RaiseEvent RebuildProgress("Getting Item version count...", "", lzReportingDbStopwatch, 0, 0)
        lstrSql = " SELECT Count(*) FROM " & lzMainDbAccessor.GetTableRef("CIV") & " WHERE CIOBJID LIKE 'CIV:%'"
        lintResult = lzMainDbAccessor.ExecuteQuery(lstrSql, lzReader, False, "Form_Databases::RebuildReportingDb", rzErr)
        If lintResult > 4 Then Return lintResult
        lzReader.Read()
        Dim lintItemVersionCount As Integer = lzReader.GetValue(0)
        lzReader.Close()

        'Get the Item link count
        RaiseEvent RebuildProgress("Getting Item link count...", "", lzReportingDbStopwatch, 0, 0)
        ' Rows with direction "R" are left out of the count, matching the copy loop below, which
        ' skips reverse links.
        lstrSql = " SELECT Count(*) FROM " & lzMainDbAccessor.GetTableRef("OLK") & " WHERE OLKDir <> 'R'"
        lintResult = lzMainDbAccessor.ExecuteQuery(lstrSql, lzReader, False, "Form_Databases::RebuildReportingDb", rzErr)
        If lintResult > 4 Then Return lintResult
        lzReader.Read()
        Dim lintItemLinkCount As Integer = lzReader.GetValue(0)
        lzReader.Close()

        'Calculate the full total and initialize the counters
        Dim lintFullTotal As Integer = lintMetadataCount + lintItemCount + lintItemVersionCount + lintItemLinkCount
        ' Holds the tick count of the last progress event; events are sent only when more than 200
        ' milliseconds have passed, so a fast copy does not flood the handler.
        Dim lintCopyTicks As Integer = Environment.TickCount
        Dim lintTotalCopied = 0

        'Get the metadata reader
        RaiseEvent RebuildProgress("Getting Metadata reader...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        lstrSql = " SELECT MTDObjID, MTDData FROM " & lzMainDbAccessor.GetTableRef("MTD")
        lintResult = lzMainDbAccessor.ExecuteQuery(lstrSql, lzReader, False, "Form_Databases::RebuildReportingDb", rzErr)
        If lintResult > 4 Then Return lintResult

        'Copy the Metadata info
        RaiseEvent RebuildProgress("Copying Metadata items...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        Dim lintMetadataCopied As Integer = 0
        ' Metadata rows are inserted one by one before any transaction is started, each passing
        ' True as the third argument of ExecuteINSERT.
        While lzReader.Read
          Dim lzParms As New DBRequestParmList
          lzParms.Add("MTDObjID", DbType.AnsiString, lzReader.GetString(0))
          lzParms.Add("MTDData", DbType.String, lzReader.GetString(1))
          lintResult = lzReportingDbAccessor.ExecuteINSERT("MTD", lzParms, True, "ReportingCacheObjectControl::AddCacheObject", rzErr)
          ' An insert failure returns straight out; the Finally block still closes the
          ' connections, but this reader is left for the connection's disconnect to release.
          If lintResult > 4 Then Return lintResult
          lintMetadataCopied += 1
          lintTotalCopied += 1
          If (Environment.TickCount - lintCopyTicks) > 200 Then
            lintCopyTicks = Environment.TickCount
            RaiseEvent RebuildProgress("Metadata items copied : " & lintMetadataCopied.CommaFormatted & " of " & lintMetadataCount.CommaFormatted, "Total copied : " & lintTotalCopied.CommaFormatted & " of " & lintFullTotal.CommaFormatted, lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
          End If
        End While

        'Close the metadata reader
        lzReader.Close()

        'Get a reader to read all the Type and Snapshot Items from the CI table
        RaiseEvent RebuildProgress("Getting Item reader...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        Dim lzCIReader As CIReader = Nothing
        ' A zero date and a zero second argument ask for CIs updated since the start of time, so
        ' the reader returns every item.
        lintResult = CIControl.GetUpdatedCIsReader(lzMainDbAccessor, New CimeraDateTime(0), 0, lzCIReader, rzErr)
        If lintResult > 4 Then Return lintResult

        'Initialise Items, Versions and ItemType Fields for processing
        Dim lzItems As LiveObjects = Nothing
        Dim lzItemFields As LiveObjects = Nothing

        'Loop through ci table and copy to reporting db
        RaiseEvent RebuildProgress("Copying Items...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        Dim lintItemsCopied As Integer = 0

        'Start a reporting db transaction
        lintResult = lzReportingDbAccessor.StartTransaction(rzErr)
        If lintResult > 4 Then Return lintResult
        Dim lintTransactionSize As Integer = 0

        'Loop through ci table and copy to reporting db
        While lzCIReader.ReadBatch(500, lzItems, lzItemFields)

          'Create the Items on the fly
          For Each lzCIObject As CIObject In lzItems

            'Next Item
            Dim lzItemType As ItemType = lzMainDbCache.CITypes.GetTypeDef(lzCIObject.CIType)

            'Copy the Item info
            lintResult = ReportingDbControl.StoreItem(lzMainDbCache, lzReportingDbAccessor, lzCIObject, lzItemType, rzErr)
            If lintResult > 4 Then Return lintResult
            lintItemsCopied += 1
            lintTotalCopied += 1
            lintTransactionSize += 1

            If (Environment.TickCount - lintCopyTicks) > 200 Then
              lintCopyTicks = Environment.TickCount
              RaiseEvent RebuildProgress("Processing Items. Copied : " & lintItemsCopied.CommaFormatted & " of " & lintItemCount.CommaFormatted, "Total copied : " & lintTotalCopied.CommaFormatted & " of " & lintFullTotal.CommaFormatted, lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
            End If

            ' Commits and reopens the transaction once more than 100,000 items are pending, so the
            ' first commit comes after item 100,001; the batch size carries over into the version
            ' and link loops.
            If lintTransactionSize > 100000 Then
              lintResult = lzReportingDbAccessor.CommitTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintResult = lzReportingDbAccessor.StartTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintTransactionSize = 0
            End If

          Next

        End While

        'Close the ci reader
        lzCIReader.Close()

        'Get a reader to read all the Versions
        RaiseEvent RebuildProgress("Getting Item Version reader...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        ' The same variable is reused for the versions reader, which is why it is reset before the
        ' call fills it again.
        lzCIReader = Nothing
        lintResult = CIControl.GetUpdatedCIVsReader(lzMainDbAccessor, New CimeraDateTime(0), 0, lzCIReader, rzErr)
        If lintResult > 4 Then Return lintResult

        'Loop through civ table and copy to reporting db
        Dim lintItemVersionsCopied As Integer = 0
        ' Cleared so the versions batch read starts with no objects left from the last item batch.
        lzItems = Nothing
        lzItemFields = Nothing

        While lzCIReader.ReadBatch(500, lzItems, lzItemFields)

          'Create the Item Versions on the fly
          For Each lzCIVersion As CIVersion In lzItems

            'Next ItemVersion
            Dim lzItemType As ItemType = lzMainDbCache.CITypes.GetTypeDef(lzCIVersion.CIType)

            'Copy the Version info
            lintResult = ReportingDbControl.StoreVersion(lzMainDbCache, lzReportingDbAccessor, lzCIVersion, lzItemType, rzErr)
            If lintResult > 4 Then Return lintResult
            lintItemVersionsCopied += 1
            lintTotalCopied += 1
            lintTransactionSize += 1

            If (Environment.TickCount - lintCopyTicks) > 200 Then
              lintCopyTicks = Environment.TickCount
              RaiseEvent RebuildProgress("Processing Item Versions. Copied : " & lintItemVersionsCopied.CommaFormatted & " of " & lintItemVersionCount.CommaFormatted, "Total copied : " & lintTotalCopied.CommaFormatted & " of " & lintFullTotal.CommaFormatted, lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
            End If

            If lintTransactionSize > 100000 Then
              lintResult = lzReportingDbAccessor.CommitTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintResult = lzReportingDbAccessor.StartTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintTransactionSize = 0
            End If

          Next

        End While

        'Close the civ reader
        lzCIReader.Close()

        'Get a reader to read all the ItemLinks
        RaiseEvent RebuildProgress("Getting Item Link reader...", "", lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
        Dim lzCILinkReader As CILinkReader = Nothing
        ' A zero date and zero second argument again request every link in the main database.
        lintResult = CILinkControl.GetUpdatedCILinksReader(lzMainDbAccessor, New CimeraDateTime(0), 0, lzCILinkReader, rzErr)
        If lintResult > 4 Then Return lintResult

        'Loop through new ols table and copy to reporting db
        Dim lintItemLinksCopied As Integer = 0
        While lzCILinkReader.Read
          ' Reverse links are skipped, so each link is stored once, in the orientation held by its
          ' non-reverse row.
          If lzCILinkReader.CILink.Direction <> ValidLink.Direction.Reverse Then

            'Copy the Item Link info
            lintResult = ReportingDbControl.StoreLink(lzMainDbCache, lzReportingDbAccessor, lzCILinkReader.CILink, False, rzErr)
            If lintResult > 4 Then Return lintResult
            lintItemLinksCopied += 1
            lintTotalCopied += 1
            lintTransactionSize += 1

            If (Environment.TickCount - lintCopyTicks) > 200 Then
              lintCopyTicks = Environment.TickCount
              RaiseEvent RebuildProgress("Processing Item Links. Copied : " & lintItemLinksCopied.CommaFormatted & " of " & lintItemLinkCount.CommaFormatted, "Total copied : " & lintTotalCopied.CommaFormatted & " of " & lintFullTotal.CommaFormatted, lzReportingDbStopwatch, lintTotalCopied, lintFullTotal)
            End If

            If lintTransactionSize > 100000 Then
              lintResult = lzReportingDbAccessor.CommitTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintResult = lzReportingDbAccessor.StartTransaction(rzErr)
              If lintResult > 4 Then Return lintResult
              lintTransactionSize = 0
            End If

          End If
        End While

        'Close the olk reader
        lzCILinkReader.Close()

        'Set reporting db status and commit
        RaiseEvent RebuildProgress("Setting Reporting DB status...", "", lzReportingDbStopwatch, 0, 0)
        ' The status is written inside the last open transaction, so it is committed together with
        ' the final batch of rows.
        lintResult = ReportingStatusControl.SetInitialSystemStatus(lzReportingDbAccessor, 0, Now.ToUniversalTime, lzMainDbCache.CacheLevel, lzSystemStatus.DBSchemaLevel, rzErr)
        If lintResult > 4 Then Return lintResult
        ' Once this commit succeeds, the Finally block finds no open transaction and only
        ' disconnects.
        lintResult = lzReportingDbAccessor.CommitTransaction(rzErr)
        If lintResult > 4 Then Return lintResult

        'Empty the reporting queue in the main DB
        RaiseEvent RebuildProgress("Emptying reporting queue in main DB...", "", lzReportingDbStopwatch, 0, 0)
        ' The queue is emptied only after the reporting commit succeeds, since the copy just made
        ' already holds the current data.
        lintResult = RPQControl.EmptyQueue(lzMainDbAccessor, rzErr)
        If lintResult > 4 Then Return lintResult

        Return 0

      Catch ex As Exception
        ' Any exception is turned into a CIM001 error on rzErr, and the value AddError returns
        ' becomes the result of the rebuild.
        Return rzErr.AddError(CimeraError.CIM001(ex))
      Finally
        ' On failure an open reporting transaction is rolled back, but batches already committed
        ' and the schema already dropped and re-created stay in place.
        If lzReportingDbAccessor IsNot Nothing AndAlso lzReportingDbAccessor.IsConnected Then
          If lzReportingDbAccessor.InTransaction Then lzReportingDbAccessor.RollbackTransaction(rzErr)
          lzReportingDbAccessor.Disconnect(rzErr)
        End If
        If lzMainDbAccessor IsNot Nothing AndAlso lzMainDbAccessor.IsConnected Then
          If lzMainDbAccessor.InTransaction Then lzMainDbAccessor.RollbackTransaction(rzErr)
          lzMainDbAccessor.Disconnect(rzErr)
        End If
      End Try

    End Function

#End Region

  End Class


  ''' <summary>
  ''' Builds the in-memory table for an item type: an object id column for every type except root,
  ''' then one or more columns per field through AddColumn.
  ''' </summary>
  Private Shared Function BuildReportingTableForItemType(ByVal rzItemType As ItemType) As DBTable

    Dim lzReportingDbTable As New DBTable(rzItemType.ReportingDbTableName)

    'Add CIOBJID if not ROOT
    If rzItemType.ObjectID <> "TYP:$ROOT" Then
      ' Created as a non-nullable 15-character string, so every non-root row must carry the item's
      ' object id.
      lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$CIOBJID", DBDataType.String, False, 15))
      lzReportingDbTable.AddIndexForColumn("FLD:A$CIOBJID", True, True, True, True)
    End If

    'Add all the Fields
    For Each lzFieldDef As FieldDef In rzItemType.CIFields
      AddColumn(lzReportingDbTable, lzFieldDef)
    Next

    Return lzReportingDbTable

  End Function

  ''' <summary>
  ''' Builds the version table for a versionable type from its version fields, with the same object
  ''' id rule as the item table but keyed on "TYP:$VER" instead of root.
  ''' </summary>
  Private Shared Function BuildReportingTableForItemTypeVersion(ByVal rzItemType As ItemType) As DBTable

    Dim lzReportingDbTable As New DBTable(rzItemType.ReportingDbTableNameVersionable)

    'Add CIOBJID if not VER
    If rzItemType.ObjectID <> "TYP:$VER" Then
      lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$CIOBJID", DBDataType.String, False, 15))
      lzReportingDbTable.AddIndexForColumn("FLD:A$CIOBJID", True, True, True, True)
    End If

    'Add VFields
    For Each lzFieldDef As FieldDef In rzItemType.CIVFields
      AddColumn(lzReportingDbTable, lzFieldDef)
    Next

    Return lzReportingDbTable

  End Function

  ''' <summary>
  ''' Builds the table for one valid link: source, target and link ids, created and updated times,
  ''' then one or more columns for each field of the link.
  ''' </summary>
  Private Shared Function BuildReportingTableForValidLink(ByVal rzValidLink As ValidLink,
                                                          ByVal rzLink As Link) As DBTable

    Dim lzReportingDbTable As New DBTable(rzValidLink.ReportingDbTableName)

    'Add columns
    lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$LKSOURCEOBJID", DBDataType.AnsiString, False, 50))
    lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$LKTARGETOBJID", DBDataType.AnsiString, False, 50))
    ' Indexes may be declared before all their columns exist in this object; the index here also
    ' covers the link id column added just after it.
    lzReportingDbTable.AddIndexForColumns(rzValidLink.ObjectID & "_SourceTarget", New Strings({"FLD:A$LKSOURCEOBJID", "FLD:A$LKTARGETOBJID", "FLD:A$LKOBJID"}), True, True, False)
    ' A second index in the opposite column order serves lookups that start from the target side.
    lzReportingDbTable.AddIndexForColumns(rzValidLink.ObjectID & "_TargetSource", New Strings({"FLD:A$LKTARGETOBJID", "FLD:A$LKSOURCEOBJID"}), False, False, False)
    lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$LKOBJID", DBDataType.AnsiString, False, 50))
    lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$LKCREATED", DBDataType.DateTime, False, 0))
    lzReportingDbTable.AddIndexForColumn("FLD:A$LKCREATED", True, False, False, False)
    lzReportingDbTable.Columns.Add(New DBColumn("FLD:A$LKUPDATED", DBDataType.DateTime, False, 0))
    lzReportingDbTable.AddIndexForColumn("FLD:A$LKUPDATED", True, False, False, False)

    'Add FieldDefs
    If rzLink.Fields.Count > 0 Then
      For Each lzFieldDef As FieldDef In rzLink.Fields
        AddColumn(lzReportingDbTable, lzFieldDef)
      Next
    End If

    Return lzReportingDbTable

  End Function


  ''' <summary>
  ''' Builds the view for an item type: one column per field, exposed under the field's name, read
  ''' from the type's table joined to every ancestor table.
  ''' </summary>
  Private Shared Function BuildReportingViewForItemType(ByVal rzItemType As ItemType,
                                                        ByVal rzCache As CacheBase,
                                                        ByVal rzDbInfo As DbInfo) As DBView

    Dim lzReportingDbView As New DBView(rzItemType.ReportingDbViewName)

    'Add all the Fields
    For Each lzFieldDef As FieldDef In rzItemType.CIFields
      AddViewColumn(lzReportingDbView, lzFieldDef, False)
    Next

    'Add From
    lzReportingDbView.From = rzDbInfo.GetTableRef(rzItemType.ReportingDbTableName) & JoinToParentTypes(rzDbInfo, rzCache.CITypes, rzItemType).ToString

    Return lzReportingDbView

  End Function

  ''' <summary>
  ''' Builds the version view: the type's version fields, then the root's item fields so each
  ''' version row also shows its item's shared data, joined through JoinToVersionParentTypes.
  ''' </summary>
  Private Shared Function BuildReportingViewForItemTypeVersion(ByVal rzItemType As ItemType,
                                                        ByVal rzCache As CacheBase,
                                                        ByVal rzDbInfo As DbInfo) As DBView

    Dim lzReportingDbView As New DBView(rzItemType.ReportingDbViewNameVersionable)

    'Add all the Fields
    For Each lzFieldDef As FieldDef In rzItemType.CIVFields
      AddViewColumn(lzReportingDbView, lzFieldDef, True)
    Next

    'Add Metadata fields
    For Each lzFieldDef As FieldDef In rzCache.CITypes.GetTypeDef("TYP:$ROOT").CIFields
      ' Object id, created and updated are skipped from the root's item fields so the version's
      ' own columns of those ids are not repeated in the view.
      Select Case lzFieldDef.ID
        Case "FLD:A$CIOBJID", "FLD:A$CICREATED", "FLD:A$CIUPDATED"
          'Skip these fields here as they have custom versions for versions
        Case Else
          AddViewColumn(lzReportingDbView, lzFieldDef, True)
      End Select
    Next

    'Add From
    lzReportingDbView.From = rzDbInfo.GetTableRef(rzItemType.ReportingDbTableNameVersionable) & JoinToVersionParentTypes(rzDbInfo, rzCache.CITypes, rzItemType).ToString

    Return lzReportingDbView

  End Function

  ''' <summary>
  ''' Builds the view over one valid link's table, naming the two end columns to suit the link type
  ''' and then adding any link fields under their field names.
  ''' </summary>
  Private Shared Function BuildReportingViewForValidLink(ByVal rzValidLink As ValidLink,
                                                         ByVal rzRootLink As Link,
                                                         ByVal rzCache As CacheBase) As DBView

    Dim lzReportingDbView As New DBView(rzValidLink.ReportingDbViewName)

    'Add columns to view
    '-------------------
    If rzValidLink.Type = ValidLink.LinkType.Reference Then
      'Add reference columns names
      lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKSOURCEOBJID", "SourceId"))
      lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKTARGETOBJID", "TargetId"))
    Else
      'Add generic link column names
      lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKSOURCEOBJID", "ParentId"))
      lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKTARGETOBJID", "ChildId"))
    End If
    lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKOBJID", "LinkId"))
    lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKCREATED", "Created"))
    lzReportingDbView.Columns.Add(New DBViewColumn("FLD:A$LKUPDATED", "Updated"))

    'Add all the Fields (if any)
    '---------------------------
    Dim lzLink As Link = rzCache.Links(rzValidLink.LinkObjectID)
    If lzLink.Fields.Count > 0 Then
      For Each lzFieldDef As FieldDef In lzLink.Fields
        AddViewColumn(lzReportingDbView, lzFieldDef, False)
      Next
    End If

    'Set From to valid link table name
    '---------------------------------
    lzReportingDbView.From = rzValidLink.ObjectID.ToValidSqlObjectName

    Return lzReportingDbView

  End Function

  ''' <summary>
  ''' Adds the view columns for one field, following the same column split AddColumn uses, so the
  ''' view and the table agree on column names.
  ''' </summary>
  Private Shared Sub AddViewColumn(ByVal rzView As DBView,
                                   ByVal rzFieldDef As FieldDef,
                                   ByVal rblnVersion As Boolean)

    ' The object id column exists in the type table and in each joined parent table, so it is
    ' named with an explicit source to avoid an ambiguous column; versions read it from
    ' "TYP:$VER#V", items from "TYP:$ROOT".
    If rzFieldDef.ID = "FLD:A$CIOBJID" Then
      If rblnVersion Then
        rzView.Columns.Add(New DBViewColumn("TYP:$VER" & VersionableColumnSuffix, rzFieldDef.ID, rzFieldDef.Name))
      Else
        rzView.Columns.Add(New DBViewColumn("TYP:$ROOT", rzFieldDef.ID, rzFieldDef.Name))
      End If
    Else
      ' Each column is aliased to the field's display name, so the view shows field names while
      ' the tables hold field ids; UpdateStatusName depends on this when it updates through views.
      Select Case rzFieldDef.Type
        ' A user field becomes two columns, user id and user name, each suffixed alike on the
        ' column and the alias.
        Case FieldDef.FieldType.User
          rzView.Columns.Add(New DBViewColumn(GetUseridColumnName(rzFieldDef.ID), GetUseridColumnName(rzFieldDef.Name)))
          rzView.Columns.Add(New DBViewColumn(GetUserNameColumnName(rzFieldDef.ID), GetUserNameColumnName(rzFieldDef.Name)))
        ' The three group types become three columns: group, user id and user name.
        Case FieldDef.FieldType.Group, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
          rzView.Columns.Add(New DBViewColumn(GetGroupColumnName(rzFieldDef.ID), GetGroupColumnName(rzFieldDef.Name)))
          rzView.Columns.Add(New DBViewColumn(GetUseridColumnName(rzFieldDef.ID), GetUseridColumnName(rzFieldDef.Name)))
          rzView.Columns.Add(New DBViewColumn(GetUserNameColumnName(rzFieldDef.ID), GetUserNameColumnName(rzFieldDef.Name)))
        Case Else
          rzView.Columns.Add(New DBViewColumn(rzFieldDef.ID, rzFieldDef.Name))
      End Select
    End If

  End Sub


  ''' <summary>
  ''' Returns the join text linking an item type's table to the tables of all its ancestors, walking
  ''' up the type hierarchy by recursion.
  ''' </summary>
  Private Shared Function JoinToParentTypes(ByVal rzDbInfo As DbInfo,
                                            ByVal rzItemTypes As ItemTypes,
                                            ByVal rzItemType As ItemType) As StringBuilder

    Dim lzSb As New StringBuilder
    ' Each level joins on its own table, so in a recursive call the parent table becomes the left
    ' side of the next joins.
    Dim lstrTypeTable As String = rzDbInfo.GetTableRef(rzItemType.ReportingDbTableName)

    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzItemTypes.GetTypeDef(lstrParentTypeObjectId)
      Dim lstrParentTypeTable As String = rzDbInfo.GetTableRef(lzParentType.ReportingDbTableName)
      Dim lstrJoinType As String = "INNER"
      ' Snapshot parents use a LEFT OUTER join, so an item still appears when it has no row in a
      ' Snapshot parent's table; all other parents use an INNER join and drop such items.
      If lzParentType.Category = ItemType.CategoryType.Snapshot Then lstrJoinType = "LEFT OUTER"
      lzSb.Append(String.Format(" {0} JOIN {1} ON {2}.{3}=", lstrJoinType, lstrParentTypeTable, lstrTypeTable, "FLD:A$CIOBJID".ToValidSqlObjectName))

      ' At root the walk stops; for any other parent the joins for that parent's own parents are
      ' appended right after its join.
      If lzParentType.ObjectID = "TYP:$ROOT" Then
        'Join on item objid
        lzSb.Append(lstrParentTypeTable & "." & "FLD:A$CIOBJID".ToValidSqlObjectName)
      Else
        'Join on child objid
        lzSb.Append(lstrParentTypeTable & "." & "FLD:A$CIOBJID".ToValidSqlObjectName)
        'Add joins for child
        lzSb.Append(JoinToParentTypes(rzDbInfo, rzItemTypes, lzParentType))
      End If
    Next

    Return lzSb

  End Function

  ''' <summary>
  ''' Returns the join text for a version view: versionable parents are joined by object id and
  ''' walked further, while a root parent is joined through the version's item id.
  ''' </summary>
  Private Shared Function JoinToVersionParentTypes(ByVal rzDbInfo As DbInfo,
                                                   ByVal rzItemTypes As ItemTypes,
                                                   ByVal rzItemType As ItemType) As StringBuilder

    Dim lzSb As New StringBuilder
    Dim lstrTypeTable As String = rzDbInfo.GetTableRef(rzItemType.ReportingDbTableNameVersionable)

    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzItemTypes.GetTypeDef(lstrParentTypeObjectId)
      Select Case lzParentType.ObjectID
        ' Versions reach the root table by matching the version's item id column with root's
        ' object id, since a version's own object id differs from its item's.
        Case "TYP:$ROOT"
          'Add custom join ($VER on $ROOT)
          Dim lstrParentTypeTable As String = rzDbInfo.GetTableRef(lzParentType.ObjectID.ToValidSqlObjectName)
          lzSb.Append(String.Format(" INNER JOIN {0} ON {1}.{2}=", lstrParentTypeTable, lstrTypeTable, "FLD:A$CIVCIID".ToValidSqlObjectName))
          lzSb.Append(lstrParentTypeTable & "." & "FLD:A$CIOBJID".ToValidSqlObjectName)
        Case Else
          ' Parents that are neither root nor versionable have no version table, so no join is
          ' added and their ancestors are not walked.
          If lzParentType.IsVersionable Then
            'Add join for real parent type
            Dim lstrParentTypeTable As String = rzDbInfo.GetTableRef(lzParentType.ReportingDbTableNameVersionable)
            Dim lstrJoinType As String = "INNER"
            If lzParentType.Category = ItemType.CategoryType.Snapshot Then lstrJoinType = "LEFT OUTER"
            lzSb.Append(String.Format(" {0} JOIN {1} ON {2}.{3}=", lstrJoinType, lstrParentTypeTable, lstrTypeTable, "FLD:A$CIOBJID".ToValidSqlObjectName))
            lzSb.Append(lstrParentTypeTable & "." & "FLD:A$CIOBJID".ToValidSqlObjectName)
            'Add joins for child
            lzSb.Append(JoinToVersionParentTypes(rzDbInfo, rzItemTypes, lzParentType))
          End If
      End Select
    Next

    Return lzSb

  End Function

  ''' <summary>
  ''' Inserts one item into the table of the given type and then, recursively, into the table of
  ''' each parent type, so an item holds one row per level of its hierarchy.
  ''' </summary>
  Public Shared Function StoreItem(ByVal rzCache As CacheBase,
                                   ByVal rzReportingDbAccessor As DBAccessor,
                                   ByVal rzItem As CIObject,
                                   ByVal rzItemType As ItemType,
                                   ByVal rzErr As ErrorInfo) As Integer

    'Build insert request
    '--------------------
    Dim lzParms As New DBRequestParmList
    Dim lstrTableName As String = rzItemType.ReportingDbTableName

    'Add objid
    If Not rzItemType.IsRoot Then
      lzParms.Add(New DBRequestParm("FLD:A$CIOBJID".ToValidSqlObjectName, DbType.String, rzItem.ObjectID))
    End If

    'Add all the Fields
    For Each lzFieldDef As FieldDef In rzItemType.CIFields
      ' Only fields flagged for reporting and present on the item are added, so any column left
      ' out stays NULL in the new row.
      If lzFieldDef.StoreInReportingDb Then
        If rzItem.Fields.Exists(lzFieldDef.ID) Then
          GetInsertFieldParms(lzParms, rzCache, rzItem.Fields.Item(lzFieldDef.ID), lzFieldDef)
        End If
      End If
    Next

    ' Passes Not InTransaction as the third argument, so inside the rebuild's batch transaction
    ' and outside of it the accessor gets the matching flag.
    Dim lintResult As Integer = rzReportingDbAccessor.ExecuteINSERT(lstrTableName, lzParms, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::StoreItem", rzErr)
    If lintResult > 4 Then Return lintResult

    'Call recursively for all parent types to build item and parent type views
    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzCache.CITypes.GetTypeDef(lstrParentTypeObjectId)
      ' The same item object is written at every level; each parent type picks out only its own
      ' fields from it.
      lintResult = StoreItem(rzCache, rzReportingDbAccessor, rzItem, lzParentType, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Deletes an item's rows from its type's table and from each ancestor table in turn, undoing
  ''' StoreItem level by level.
  ''' </summary>
  Public Shared Function DeleteItem(ByVal rzCache As CacheBase,
                                    ByVal rzReportingDbAccessor As DBAccessor,
                                    ByVal rzItem As CIObject,
                                    ByVal rzItemType As ItemType,
                                    ByVal rzErr As ErrorInfo) As Integer

    'Build delete request
    '--------------------
    Dim lstrTableName As String = rzItemType.ReportingDbTableName
    ' Single quotes in the id are doubled before it is placed in the filter, so an id of a'b
    ' becomes the literal 'a''b'.
    Dim lstrFilterClause As String = "FLD:A$CIOBJID".ToValidSqlObjectName & "='" & Replace(rzItem.ObjectID, "'", "''") & "'"

    'Perform delete
    Dim lintResult As Integer = rzReportingDbAccessor.ExecuteDELETE(lstrTableName, lstrFilterClause, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::DeleteItem", rzErr)
    If lintResult > 4 Then Return lintResult

    'Call recursively for all parent types
    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzCache.CITypes.GetTypeDef(lstrParentTypeObjectId)
      lintResult = DeleteItem(rzCache, rzReportingDbAccessor, rzItem, lzParentType, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Inserts one version into its type's version table and into the version table of every
  ''' versionable ancestor.
  ''' </summary>
  Public Shared Function StoreVersion(ByVal rzCache As CacheBase,
                                      ByVal rzReportingDbAccessor As DBAccessor,
                                      ByVal rzItemVersion As CIVersion,
                                      ByVal rzItemType As ItemType,
                                      ByVal rzErr As ErrorInfo) As Integer

    'Build insert request
    '--------------------
    Dim lzParms As New DBRequestParmList
    Dim lstrTableName As String = rzItemType.ReportingDbTableNameVersionable

    'Add objid (unless $VER)
    If rzItemType.ObjectID <> "TYP:$VER" Then
      lzParms.Add(New DBRequestParm("FLD:A$CIOBJID".ToValidSqlObjectName, DbType.String, rzItemVersion.ObjectID))
    End If

    'Add all the Fields
    For Each lzFieldDef As FieldDef In rzItemType.CIVFields
      If lzFieldDef.StoreInReportingDb Then
        If rzItemVersion.Fields.Exists(lzFieldDef.ID) Then
          GetInsertFieldParms(lzParms, rzCache, rzItemVersion.Fields.Item(lzFieldDef.ID), lzFieldDef)
        End If
      End If
    Next

    Dim lintResult As Integer = rzReportingDbAccessor.ExecuteINSERT(lstrTableName, lzParms, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::StoreVersion", rzErr)
    If lintResult > 4 Then Return lintResult

    'Call recursively for all versionable parent types
    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzCache.CITypes.GetTypeDef(lstrParentTypeObjectId)
      ' Non-versionable ancestors have no version table, so they are skipped and their own parents
      ' are not visited.
      If lzParentType.IsVersionable Then
        lintResult = StoreVersion(rzCache, rzReportingDbAccessor, rzItemVersion, lzParentType, rzErr)
        If lintResult > 4 Then Return lintResult
      End If
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Deletes a version's rows from its type's version table and from each versionable ancestor's
  ''' version table, mirroring StoreVersion.
  ''' </summary>
  Public Shared Function DeleteVersion(ByVal rzCache As CacheBase,
                                       ByVal rzReportingDbAccessor As DBAccessor,
                                       ByVal rzItemVersion As CIVersion,
                                       ByVal rzItemType As ItemType,
                                       ByVal rzErr As ErrorInfo) As Integer

    'Build delete request
    '--------------------
    Dim lstrTableName As String = rzItemType.ReportingDbTableNameVersionable
    Dim lstrFilterClause As String = "FLD:A$CIOBJID".ToValidSqlObjectName & "='" & Replace(rzItemVersion.ObjectID, "'", "''") & "'"

    'Perform delete
    Dim lintResult As Integer = rzReportingDbAccessor.ExecuteDELETE(lstrTableName, lstrFilterClause, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::DeleteVersion", rzErr)
    If lintResult > 4 Then Return lintResult

    'Call recursively for all versionable parent types
    For Each lstrParentTypeObjectId As String In rzItemType.GetParentTypeObjectIds
      Dim lzParentType As ItemType = rzCache.CITypes.GetTypeDef(lstrParentTypeObjectId)
      If lzParentType.IsVersionable Then
        lintResult = DeleteVersion(rzCache, rzReportingDbAccessor, rzItemVersion, lzParentType, rzErr)
        If lintResult > 4 Then Return lintResult
      End If
    Next

    Return 0

  End Function


  ''' <summary>
  ''' Inserts one link row into its valid link's table; the valid link and its link must both be in
  ''' the cache.
  ''' </summary>
  Public Shared Function StoreLink(ByVal rzCache As CacheBase,
                                   ByVal rzReportingDbAccessor As DBAccessor,
                                   ByVal rzItemLink As CILink,
                                   ByVal rblnReverseLink As Boolean,
                                   ByVal rzErr As ErrorInfo) As Integer

    Dim lzParms As New DBRequestParmList
    Dim lzValidLink As ValidLink = rzCache.ValidLinks.Item(rzItemLink.ValidLinkObjectID)
    Dim lstrTableName As String = lzValidLink.ReportingDbTableName

    'Add parms
    If rblnReverseLink Then
      lzParms.Add(New DBRequestParm("FLD:A$LKSOURCEOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.TargetObjectID))
      lzParms.Add(New DBRequestParm("FLD:A$LKTARGETOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.SourceObjectID))
    Else
      If rzItemLink.Direction = ValidLink.Direction.Reverse Then
        lzParms.Add(New DBRequestParm("FLD:A$LKSOURCEOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.TargetObjectID))
        lzParms.Add(New DBRequestParm("FLD:A$LKTARGETOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.SourceObjectID))
      Else
        lzParms.Add(New DBRequestParm("FLD:A$LKSOURCEOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.SourceObjectID))
        lzParms.Add(New DBRequestParm("FLD:A$LKTARGETOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.TargetObjectID))
      End If
    End If
    lzParms.Add(New DBRequestParm("FLD:A$LKOBJID".ToValidSqlObjectName, DbType.String, rzItemLink.ObjectID))
    ' Created and updated are read from the link's fields and converted to local date and time, so
    ' both fields must be present on every link.
    lzParms.Add(New DBRequestParm("FLD:A$LKCREATED".ToValidSqlObjectName, DbType.DateTime, New CimeraDateTime(rzItemLink.Fields.Item("FLD:A$LKCREATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.Local)))
    lzParms.Add(New DBRequestParm("FLD:A$LKUPDATED".ToValidSqlObjectName, DbType.DateTime, New CimeraDateTime(rzItemLink.Fields.Item("FLD:A$LKUPDATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.Local)))

    'Add all the Fields (if any)
    '---------------------------
    Dim lzLink As Link = rzCache.Links.Item(lzValidLink.LinkObjectID)
    If lzLink.Fields.Count > 0 Then
      ' Every link field present on the link is added; unlike items, no reporting flag is checked.
      For Each lzFieldDef As FieldDef In lzLink.Fields
        If rzItemLink.Fields.Exists(lzFieldDef.ID) Then
          GetInsertFieldParms(lzParms, rzCache, rzItemLink.Fields.Item(lzFieldDef.ID), lzFieldDef)
        End If
      Next
    End If

    Return rzReportingDbAccessor.ExecuteINSERT(lstrTableName, lzParms, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::StoreLink", rzErr)

  End Function

  ''' <summary>
  ''' Deletes a link row by its link object id, with quotes doubled in the filter as in DeleteItem.
  ''' </summary>
  Public Shared Function DeleteLink(ByVal rzCache As CacheBase,
                                    ByVal rzReportingDbAccessor As DBAccessor,
                                    ByVal rzItemLink As CILink,
                                    ByVal rzErr As ErrorInfo) As Integer

    'Build delete request
    '--------------------
    Dim lstrTableName As String = rzCache.ValidLinks.Item(rzItemLink.ValidLinkObjectID).ReportingDbTableName
    Dim lstrFilterClause As String = "FLD:A$LKOBJID".ToValidSqlObjectName & "='" & Replace(rzItemLink.ObjectID, "'", "''") & "'"

    'Perform delete
    Return rzReportingDbAccessor.ExecuteDELETE(lstrTableName, lstrFilterClause, Not rzReportingDbAccessor.InTransaction, "ReportingDbControl::DeleteLink", rzErr)

  End Function

  ''' <summary>
  ''' Adds the insert parameters for one field, converting the stored value by field type; the
  ''' columns named here must match those AddColumn creates for the same type.
  ''' </summary>
  Private Shared Sub GetInsertFieldParms(ByVal rzParms As DBRequestParmList,
                                         ByVal rzCache As CacheBase,
                                         ByVal rzFieldData As FieldData,
                                         ByVal rzFieldDef As FieldDef)

    Dim lstrColumnName As String

    'Check the FieldData is not empty
    '--------------------------------
    If rzFieldData.Value = "" Then Exit Sub 'nothing to add

    'Convert from ci name to column name and add parm
    '------------------------------------------------
    lstrColumnName = rzFieldDef.ID.ToValidSqlObjectName

    'Parse and Add the parms
    '-----------------------
    Dim lintMaxLength As Integer
    Select Case rzFieldDef.Type
      ' These types store the cache's text for the value rather than the raw value, which is why
      ' renames must be pushed through the Update...Name methods.
      Case FieldDef.FieldType.Employee, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIType, FieldDef.FieldType.CIStatus
        rzParms.Add(New DBRequestParm(lstrColumnName, DbType.String, rzCache.ToString(rzFieldData.Value).ToString))
      Case FieldDef.FieldType.Group, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
        ' Example: a value of "abc/xyz" splits into "abc", stored as group text, and "xyz", used
        ' as the key into the cache's users for user id and full name.
        Dim lstrValueBits() As String = rzFieldData.Value.Split("/"c)
        rzParms.Add(New DBRequestParm(GetGroupColumnName(lstrColumnName), DbType.String, rzCache.ToString(lstrValueBits(0)).ToString))
        ' A missing or blank part after the slash leaves the user id and user name columns NULL.
        If lstrValueBits.Length > 1 AndAlso lstrValueBits(1).Trim <> "" Then
          rzParms.Add(New DBRequestParm(GetUseridColumnName(lstrColumnName), DbType.String, rzCache.Users(lstrValueBits(1)).Userid))
          rzParms.Add(New DBRequestParm(GetUserNameColumnName(lstrColumnName), DbType.String, rzCache.Users(lstrValueBits(1)).FullName))
        End If
      Case FieldDef.FieldType.User
        ' The value must name a user held in the cache; its user id and full name fill the two
        ' user columns.
        rzParms.Add(New DBRequestParm(GetUseridColumnName(lstrColumnName), DbType.String, rzCache.Users(rzFieldData.Value).Userid))
        rzParms.Add(New DBRequestParm(GetUserNameColumnName(lstrColumnName), DbType.String, rzCache.Users(rzFieldData.Value).FullName))
      Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.CodeSamples, FieldDef.FieldType.Colour
        ' Text is cut to the field's length, or to 255 when that length is 0 or less; a
        ' 300-character value with no length set keeps its first 255 characters, while a
        ' 10-character value with length 40 is kept whole.
        lintMaxLength = 255
        If rzFieldDef.TextLength > 0 Then lintMaxLength = rzFieldDef.TextLength
        rzParms.Add(lstrColumnName, DbType.String, rzFieldData.Value.Substring(0, Math.Min(rzFieldData.Value.Length, lintMaxLength)))
      Case FieldDef.FieldType.Attachments
        Dim lstrFileDetailList As String = ""
        If rzFieldData.Value <> "" Then
          lstrFileDetailList = New FileAttachmentCollection(New SerializedData(rzFieldData.Value)).ToStringNames.ToString
        End If
        rzParms.Add(lstrColumnName, DbType.String, lstrFileDetailList)
      Case FieldDef.FieldType.History
        ' History is rebuilt from the original value with the new value's changes applied, then
        ' stored as formatted text rather than in its serialized form.
        Dim lzHistoryEntryList As New HistoryEntryList(rzFieldData.OriginalValue)
        lzHistoryEntryList.ApplyChanges(New HistoryEntryListChanges(New SerializedData(rzFieldData.NewValue)))
        rzParms.Add(lstrColumnName, DbType.String, lzHistoryEntryList.ToFormattedString(HistoryEntry.FormatStyle.Normal))
      Case FieldDef.FieldType.CIObject, FieldDef.FieldType.Hyperlink, FieldDef.FieldType.Text, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.SelectionListUnrestricted
        rzParms.Add(lstrColumnName, DbType.String, rzFieldData.Value)
      Case FieldDef.FieldType.YesNo
        ' Converted with the language's CBool, so the value must be text that CBool accepts, such
        ' as True, False or a number.
        rzParms.Add(lstrColumnName, DbType.Boolean, CBool(rzFieldData.Value))
      Case FieldDef.FieldType.Cache, FieldDef.FieldType.Citext, FieldDef.FieldType.[Integer], FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
        ' These types are stored as 64-bit integers, converted with CLng from the stored text.
        rzParms.Add(lstrColumnName, DbType.Int64, CLng(rzFieldData.Value))
      Case FieldDef.FieldType.Float
        rzParms.Add(lstrColumnName, DbType.Double, CDbl(rzFieldData.Value))
      Case FieldDef.FieldType.DateTime
        ' Converted through CimeraDateTime to local time, the same way link created and updated
        ' times are stored.
        rzParms.Add(lstrColumnName, DbType.DateTime, New CimeraDateTime(rzFieldData.Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.Local))
      Case FieldDef.FieldType.TimestampUTC, FieldDef.FieldType.Time
        'Added to allow creation of Timestamp UTC fields in data extract after auto feature
        rzParms.Add(lstrColumnName, DbType.String, rzFieldData.Value)
      ' Field types with no case here, such as FormLayout, FileDropbox and RichText, add no
      ' parameter, matching AddColumn, which creates no column for them.
      Case FieldDef.FieldType.Date
        rzParms.Add(lstrColumnName, DbType.Date, New CimeraDate(rzFieldData.Value).ToDate)
    End Select

  End Sub

  ''' <summary>
  ''' Adds the column or columns for one field to an in-memory table, with an index on most of them;
  ''' the same method also builds throwaway tables for column changes in UpdateItemTypeFields and
  ''' UpdateLinkFields.
  ''' </summary>
  Private Shared Sub AddColumn(ByVal rzTable As DBTable,
                               ByVal rzFieldDef As FieldDef)

    Dim lstrColumnName As String = rzFieldDef.ID.ToValidSqlObjectName
    Dim lintMaxLength As Integer

    Select Case rzFieldDef.Type
      Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.CodeSamples, FieldDef.FieldType.Colour
        lintMaxLength = 255
        If rzFieldDef.TextLength > 0 Then lintMaxLength = rzFieldDef.TextLength
        ' A field with the object id as its id becomes a non-nullable column with different index
        ' flags; all other text fields are nullable.
        If rzFieldDef.ID = "FLD:A$CIOBJID" Then
          rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.String, False, lintMaxLength))
          rzTable.AddIndexForColumn(lstrColumnName, True, True, True, False)
        Else
          rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.String, True, lintMaxLength))
          rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
        End If
      ' These types hold text looked up through the cache or chosen from a list, so they share a
      ' fixed 255-character column.
      Case FieldDef.FieldType.CIObject, FieldDef.FieldType.Employee, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIType, FieldDef.FieldType.CIStatus, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.SelectionListUnrestricted
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
      ' Group fields split into three columns named by the suffix helpers below, matching the
      ' three values GetInsertFieldParms writes.
      Case FieldDef.FieldType.Group, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
        rzTable.Columns.Add(New DBColumn(GetGroupColumnName(lstrColumnName), DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(GetGroupColumnName(lstrColumnName), True, False, False, False)
        rzTable.Columns.Add(New DBColumn(GetUseridColumnName(lstrColumnName), DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(GetUseridColumnName(lstrColumnName), True, False, False, False)
        rzTable.Columns.Add(New DBColumn(GetUserNameColumnName(lstrColumnName), DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(GetUserNameColumnName(lstrColumnName), True, False, False, False)
      Case FieldDef.FieldType.User
        rzTable.Columns.Add(New DBColumn(GetUseridColumnName(lstrColumnName), DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(GetUseridColumnName(lstrColumnName), True, False, False, False)
        rzTable.Columns.Add(New DBColumn(GetUserNameColumnName(lstrColumnName), DBDataType.String, True, 255))
        rzTable.AddIndexForColumn(GetUserNameColumnName(lstrColumnName), True, False, False, False)
      ' Long text types use an unbounded text column and get no index.
      Case FieldDef.FieldType.Attachments, FieldDef.FieldType.History, FieldDef.FieldType.Hyperlink, FieldDef.FieldType.Text
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.Text, True))
      Case FieldDef.FieldType.YesNo
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.Boolean, True))
      Case FieldDef.FieldType.Cache, FieldDef.FieldType.Citext, FieldDef.FieldType.[Integer], FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.Int64, True))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
      Case FieldDef.FieldType.Float
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.Double, True))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
      Case FieldDef.FieldType.DateTime
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.DateTime, True))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
      ' Fields of these types get no column, so they are also missing from the table's insert
      ' parameters.
      Case FieldDef.FieldType.FormLayout, FieldDef.FieldType.FileDropbox, FieldDef.FieldType.RichText
        'Exclude the field - don't add a column - may change in future
      Case FieldDef.FieldType.TimestampUTC, FieldDef.FieldType.Time
        'Added to allow creation of Timestamp UTC fields in data extract after auto feature
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.String, True, 8))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
      Case FieldDef.FieldType.Date
        rzTable.Columns.Add(New DBColumn(lstrColumnName, DBDataType.Date, True))
        rzTable.AddIndexForColumn(lstrColumnName, True, False, False, False)
    End Select

  End Sub

  ''' <summary>
  ''' Suffix rule shared by table columns, view columns, insert parameters and the rename updates,
  ''' so all of them must use these helpers to name the same columns.
  ''' </summary>
  Public Shared Function GetGroupColumnName(rstrFieldId As String) As String

    Return rstrFieldId & "_Group"

  End Function

  Public Shared Function GetUseridColumnName(rstrFieldId As String) As String

    Return rstrFieldId & "_Userid"

  End Function

  Public Shared Function GetUserNameColumnName(rstrFieldId As String) As String

    Return rstrFieldId & "_UserName"

  End Function


  ''' <summary>
  ''' Renames a bucket in every root row that holds the old name, since items store the bucket's
  ''' text rather than its id.
  ''' </summary>
  Public Shared Function UpdateBucketName(ByVal rzCache As CacheBase,
                                          ByVal rzReportingDbAccessor As DBAccessor,
                                          ByVal rstrExistingBucketName As String,
                                          ByVal rstrUpdatedBucketName As String,
                                          ByVal rzErr As ErrorInfo) As Integer

    'Build update request
    '--------------------
    Dim lzParms As New DBRequestParmList
    lzParms.Add("FLD:O$CIBUCKET".ToValidSqlObjectName, DbType.String, rstrUpdatedBucketName)
    Dim lstrTable As String = "TYP:$ROOT".ToValidSqlObjectName
    ' Quotes are doubled in the old name before it goes into the filter.
    Dim lstrFilterClause As String = "FLD:O$CIBUCKET".ToValidSqlObjectName & "='" & Replace(rstrExistingBucketName, "'", "''") & "'"

    'Perform update
    Return rzReportingDbAccessor.ExecuteUPDATE(lstrTable, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateBucketName", rzErr)


  End Function

  ''' <summary>
  ''' Renames an item type in every root row holding the old type text, the same way
  ''' UpdateBucketName renames buckets.
  ''' </summary>
  Public Shared Function UpdateItemTypeName(ByVal rzCache As CacheBase,
                                            ByVal rzReportingDbAccessor As DBAccessor,
                                            ByVal rstrExistingItemTypeName As String,
                                            ByVal rstrUpdatedItemTypeName As String,
                                            ByVal rzErr As ErrorInfo) As Integer

    'Build update request
    '--------------------
    Dim lzParms As New DBRequestParmList
    lzParms.Add("FLD:O$CITYPE".ToValidSqlObjectName, DbType.String, rstrUpdatedItemTypeName)
    Dim lstrTable As String = "TYP:$ROOT".ToValidSqlObjectName
    Dim lstrFilterClause As String = "FLD:O$CITYPE".ToValidSqlObjectName & "='" & Replace(rstrExistingItemTypeName, "'", "''") & "'"

    'Perform update
    Return rzReportingDbAccessor.ExecuteUPDATE(lstrTable, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateItemTypeName", rzErr)


  End Function

  ''' <summary>
  ''' Renames a status for the listed item types, updating through the non-versionable and
  ''' versionable views rather than the tables.
  ''' </summary>
  Public Shared Function UpdateStatusName(ByVal rzCache As CacheBase,
                                          ByVal rzReportingDbAccessor As DBAccessor,
                                          ByVal rstrExistingStatusName As String,
                                          ByVal rstrUpdatedStatusName As String,
                                          ByVal rzItemTypesList As KeyList,
                                          ByVal rzErr As ErrorInfo) As Integer

    ' Column names are taken from the fields' display names because the views expose each field
    ' under its name, as set up in AddViewColumn.
    Dim lstrStatusColumn As String = rzCache.CITypes.Item("TYP:$NONVER").CIFields("FLD:O$CISTATUS").Name
    Dim lstrItemTypeColumn As String = rzCache.CITypes.Item("TYP:$ROOT").CIFields("FLD:O$CITYPE").Name

    'Build update request
    '--------------------
    Dim lstrFilterClause As String = lstrItemTypeColumn.ToValidSqlObjectName & " IN (" & rzItemTypesList.ToString & ")" _
                                   & " AND " & lstrStatusColumn.ToValidSqlObjectName & "='" & Replace(rstrExistingStatusName, "'", "''") & "'"

    Dim lzParms As New DBRequestParmList
    lzParms.Add(lstrStatusColumn.ToValidSqlObjectName, DbType.String, rstrUpdatedStatusName)

    'Perform update on non versionables and versionables
    Dim lintResult As Integer = rzReportingDbAccessor.ExecuteUPDATE(rzCache.CITypes.Item("TYP:$NONVER").ReportingDbViewName, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateStatusName_1", rzErr)
    If lintResult > 4 Then Return lintResult

    ' The version view update runs only if the first one succeeded, and its result is what the
    ' method returns.
    lintResult = rzReportingDbAccessor.ExecuteUPDATE(rzCache.CITypes.Item("TYP:$VER").ReportingDbViewNameVersionable, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateStatusName_2", rzErr)

    Return lintResult

  End Function

  ''' <summary>
  ''' Renames a group in the group column of every matching field across all item tables and, for
  ''' versionable types, their version tables.
  ''' </summary>
  Public Shared Function UpdateGroupName(ByVal rzCache As CacheBase,
                                         ByVal rzReportingDbAccessor As DBAccessor,
                                         ByVal rstrExistingGroupName As String,
                                         ByVal rstrUpdatedGroupName As String,
                                         ByVal rzErr As ErrorInfo) As Integer

    ' Stays 0 when no item type has a matching field, so no update is run and the method reports
    ' success.
    Dim lintResult As Integer

    'Loop through all the item types
    '-------------------------------
    For Each lstrItemTypeId As String In rzCache.CITypes.KeyList
      Dim lzItemType As ItemType = rzCache.CITypes.GetTypeDef(lstrItemTypeId)

      'Do non-versionable fields
      '-------------------------
      For Each lzFieldDef As FieldDef In lzItemType.CIFields

        ' Employee fields are included along with the three group types when choosing which
        ' columns to update.
        If lzFieldDef.Type = FieldDef.FieldType.Employee OrElse lzFieldDef.Type = FieldDef.FieldType.Group_User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse lzFieldDef.Type = FieldDef.FieldType.Group Then

          'Build update request
          '--------------------
          Dim lstrColumnName As String = GetGroupColumnName(lzFieldDef.ID).ToValidSqlObjectName
          Dim lzParms As New DBRequestParmList
          lzParms.Add(lstrColumnName, DbType.String, rstrUpdatedGroupName)
          ' Only rows whose group column equals the old name exactly are changed.
          Dim lstrFilterClause As String = lstrColumnName & "='" & Replace(rstrExistingGroupName, "'", "''") & "'"

          'Perform update
          lintResult = rzReportingDbAccessor.ExecuteUPDATE(lzItemType.ReportingDbTableName, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateGroupName_1", rzErr)
          If lintResult > 4 Then Return lintResult

        End If

      Next

      'Do versionable fields
      '---------------------
      If lzItemType.IsVersionable Then
        ' Version fields are handled separately because they live in the version table, not in the
        ' item table.
        For Each lzFieldDef As FieldDef In lzItemType.CIVFields

          If lzFieldDef.Type = FieldDef.FieldType.Employee OrElse lzFieldDef.Type = FieldDef.FieldType.Group_User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse lzFieldDef.Type = FieldDef.FieldType.Group Then

            'Build update request
            '--------------------
            Dim lstrColumnName As String = GetGroupColumnName(lzFieldDef.ID).ToValidSqlObjectName
            Dim lzParms As New DBRequestParmList
            lzParms.Add(lstrColumnName, DbType.String, rstrUpdatedGroupName)
            Dim lstrFilterClause As String = lstrColumnName & "='" & Replace(rstrExistingGroupName, "'", "''") & "'"

            'Perform update
            lintResult = rzReportingDbAccessor.ExecuteUPDATE(lzItemType.ReportingDbTableNameVersionable, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateGroupName_2", rzErr)
            If lintResult > 4 Then Return lintResult

          End If

        Next

      End If

    Next

    Return lintResult

  End Function

  ''' <summary>
  ''' Replaces a user's id and name in the user columns of every matching field across all item
  ''' tables and version tables.
  ''' </summary>
  Public Shared Function UpdateUseridOrName(ByVal rzCache As CacheBase,
                                            ByVal rzReportingDbAccessor As DBAccessor,
                                            ByVal rstrExistingUserid As String,
                                            ByVal rstrExistingUserName As String,
                                            ByVal rstrUpdatedUserid As String,
                                            ByVal rstrUpdatedUserName As String,
                                            ByVal rzErr As ErrorInfo) As Integer

    Dim lintResult As Integer

    'Loop through all the item types
    '-------------------------------
    For Each lstrItemTypeId As String In rzCache.CITypes.KeyList
      Dim lzItemType As ItemType = rzCache.CITypes.GetTypeDef(lstrItemTypeId)

      'Do non-versionable fields
      '-------------------------
      For Each lzFieldDef As FieldDef In lzItemType.CIFields

        ' User fields and the three group types are updated here, since each of them has user id
        ' and user name columns.
        If lzFieldDef.Type = FieldDef.FieldType.User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse lzFieldDef.Type = FieldDef.FieldType.Group Then

          'Build update request
          '--------------------
          Dim lstrUseridColumnName As String = GetUseridColumnName(lzFieldDef.ID).ToValidSqlObjectName
          Dim lstrUserNameColumnName As String = GetUserNameColumnName(lzFieldDef.ID).ToValidSqlObjectName
          Dim lzParms As New DBRequestParmList
          lzParms.Add(lstrUseridColumnName, DbType.String, rstrUpdatedUserid)
          lzParms.Add(lstrUserNameColumnName, DbType.String, rstrUpdatedUserName)
          ' Rows matching either the old user id or the old name receive both new values, so a row
          ' that changed only one of them is still brought fully up to date.
          Dim lstrFilterClause As String = lstrUseridColumnName & "='" & Replace(rstrExistingUserid, "'", "''") & "' OR " & lstrUserNameColumnName & "='" & Replace(rstrExistingUserName, "'", "''") & "'"

          'Perform update
          lintResult = rzReportingDbAccessor.ExecuteUPDATE(lzItemType.ReportingDbTableName, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateUseridOrName_1", rzErr)
          If lintResult > 4 Then Return lintResult

        End If

      Next

      'Do versionable fields
      '---------------------
      If lzItemType.IsVersionable Then
        ' Same update applied to version fields in the version tables of versionable types.
        For Each lzFieldDef As FieldDef In lzItemType.CIVFields

          If lzFieldDef.Type = FieldDef.FieldType.User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_User OrElse lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse lzFieldDef.Type = FieldDef.FieldType.Group Then

            'Build update request
            '--------------------
            Dim lstrUseridColumnName As String = GetUseridColumnName(lzFieldDef.ID).ToValidSqlObjectName
            Dim lstrUserNameColumnName As String = GetUserNameColumnName(lzFieldDef.ID).ToValidSqlObjectName
            Dim lzParms As New DBRequestParmList
            lzParms.Add(lstrUseridColumnName, DbType.String, rstrUpdatedUserid)
            lzParms.Add(lstrUserNameColumnName, DbType.String, rstrUpdatedUserName)
            Dim lstrFilterClause As String = lstrUseridColumnName & "='" & Replace(rstrExistingUserid, "'", "''") & "' OR " & lstrUserNameColumnName & "='" & Replace(rstrExistingUserName, "'", "''") & "'"

            'Perform update
            lintResult = rzReportingDbAccessor.ExecuteUPDATE(lzItemType.ReportingDbTableNameVersionable, lzParms, lstrFilterClause, False, "ReportingDbControl::UpdateUseridOrName_2", rzErr)
            If lintResult > 4 Then Return lintResult

          End If

        Next

      End If

    Next

    Return lintResult

  End Function


  ''' <summary>
  ''' Creates a new valid link's table and then its view, building both the way the full rebuild
  ''' does; the view is skipped if the table fails.
  ''' </summary>
  Public Shared Function CreateValidLink(rzCache As CacheBase,
                                         rzReportingDbAdmin As DBAdministrator,
                                         rzValidLink As ValidLink,
                                         rzErr As ErrorInfo) As Integer

    Dim rintResult As Integer = rzReportingDbAdmin.CreateTable(BuildReportingTableForValidLink(rzValidLink, rzCache.Links.Item(rzValidLink.LinkObjectID)), rzErr)
    If rintResult > 4 Then Return rintResult
    rintResult = rzReportingDbAdmin.CreateView(BuildReportingViewForValidLink(rzValidLink, rzCache.Links("LNK:$ROOT"), rzCache), rzErr)

    Return rintResult

  End Function

  ''' <summary>
  ''' Replaces a valid link's view when its name changes: the old view is dropped and a new one
  ''' built from the updated valid link.
  ''' </summary>
  Public Shared Function UpdateValidLinkName(rzCache As CacheBase,
                                             rzReportingDbAdmin As DBAdministrator,
                                             rzExistingValidLink As ValidLink,
                                             rzUpdatedValidLink As ValidLink,
                                             rzErr As ErrorInfo) As Integer

    Dim rintResult As Integer = rzReportingDbAdmin.DropView(rzExistingValidLink.ReportingDbViewName, rzErr)
    If rintResult > 4 Then Return rintResult
    rintResult = rzReportingDbAdmin.CreateView(BuildReportingViewForValidLink(rzUpdatedValidLink, rzCache.Links("LNK:$ROOT"), rzCache), rzErr)

    Return rintResult

  End Function

  ''' <summary>
  ''' Drops a valid link's view before its table, since the view depends on the table.
  ''' </summary>
  Public Shared Function DeleteValidLink(rzCache As CacheBase, rzReportingDbAdmin As DBAdministrator, rzValidLink As ValidLink, rzErr As ErrorInfo) As Integer

    Dim rintResult As Integer = rzReportingDbAdmin.DropView(rzValidLink.ReportingDbViewName, rzErr)
    If rintResult > 4 Then Return rintResult
    rintResult = rzReportingDbAdmin.DropTable(rzValidLink.ReportingDbTableName, rzErr)

    Return rintResult

  End Function

  ''' <summary>
  ''' Drops the views of the given valid links, stopping at the first failure; pairs with
  ''' CreateValidLinkViews.
  ''' </summary>
  Public Shared Function DropValidLinkViews(rzReportingDbAdmin As DBAdministrator, rzValidLinks As ValidLinkCollection, rzErr As ErrorInfo) As Integer

    For Each lzValidLink As ValidLink In rzValidLinks
      Dim rintResult As Integer = rzReportingDbAdmin.DropView(lzValidLink.ReportingDbViewName, rzErr)
      If rintResult > 4 Then Return rintResult
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Builds and creates a view for each valid link given, using the links in the cache for their
  ''' fields.
  ''' </summary>
  Public Shared Function CreateValidLinkViews(rzCache As CacheBase, rzReportingDbAdmin As DBAdministrator, rzValidLinks As ValidLinkCollection, rzErr As ErrorInfo) As Integer

    For Each lzValidLink As ValidLink In rzValidLinks
      Dim rintResult As Integer = rzReportingDbAdmin.CreateView(BuildReportingViewForValidLink(lzValidLink, rzCache.Links("LNK:$ROOT"), rzCache), rzErr)
      If rintResult > 4 Then Return rintResult
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Alters the tables of every valid link that uses a changed link, dropping the columns of
  ''' removed fields and adding those of new fields.
  ''' </summary>
  Public Shared Function UpdateLinkFields(ByVal rzCache As CacheBase,
                                          ByVal rzReportingDbAdmin As DBAdministrator,
                                          ByVal rzValidLinksUsingLink As ValidLinkCollection,
                                          ByVal rzAddedFields As FieldDefCollection,
                                          ByVal rzDeletedFields As FieldDefCollection,
                                          ByVal rzErr As ErrorInfo) As Integer

    For Each lzValidLink As ValidLink In rzValidLinksUsingLink
      Dim lstrTableName As String = lzValidLink.ReportingDbTableName

      'Create a Table object for added columns
      Dim lzReportingDbTable As New DBTable(lstrTableName)
      For Each lzFieldDef As FieldDef In rzAddedFields
        AddColumn(lzReportingDbTable, lzFieldDef)
      Next

      'Create a Table object for deleted columns
      Dim lzDeletedReportingDbTable As New DBTable(lstrTableName)
      For Each lzFieldDef As FieldDef In rzDeletedFields
        AddColumn(lzDeletedReportingDbTable, lzFieldDef)
      Next

      'Drop deleted indexes and columns
      For Each lzDBIndex As DBIndex In lzDeletedReportingDbTable.Indexes
        Dim lintResult As Integer = rzReportingDbAdmin.DropIndex(lstrTableName, lzDBIndex, rzErr)
        If lintResult > 4 Then Return lintResult
      Next

      For Each lzDBColumn As DBColumn In lzDeletedReportingDbTable.Columns
        Dim lintResult As Integer = rzReportingDbAdmin.DropColumn(lstrTableName, lzDBColumn.Name, rzErr)
        If lintResult > 4 Then Return lintResult
      Next

      'Create added columns and indexes
      For Each lzDBColumn As DBColumn In lzReportingDbTable.Columns
        Dim lintResult As Integer = rzReportingDbAdmin.CreateColumn(lstrTableName, lzDBColumn, rzErr)
        If lintResult > 4 Then Return lintResult
      Next

      For Each lzDBIndex As DBIndex In lzReportingDbTable.Indexes
        Dim lintResult As Integer = rzReportingDbAdmin.CreateIndex(lstrTableName, lzDBIndex, rzErr)
        If lintResult > 4 Then Return lintResult
      Next

    Next

    Return 0

  End Function


  ''' <summary>
  ''' Creates the reporting table for a new item type, its view when allowed, and its version table
  ''' and version view when the type is versionable.
  ''' </summary>
  Public Shared Function CreateItemType(ByVal rzCache As CacheBase, ByVal rzReportingDbAdmin As DBAdministrator, ByVal rzNewRawItemType As ItemType, ByVal rzErr As ErrorInfo) As Integer

    'Create Table
    Dim lzReportingDbTable As DBTable = BuildReportingTableForItemType(rzNewRawItemType)
    Dim rintResult As Integer = rzReportingDbAdmin.CreateTable(lzReportingDbTable, rzErr)
    If rintResult > 4 Then Return rintResult

    Dim lzNewItemType As ItemType = rzCache.CITypes(rzNewRawItemType.ObjectID)

    'Create View
    Dim lblnAllowView As Boolean = (Not rzNewRawItemType.IsRoot AndAlso rzCache.CITypes(rzNewRawItemType.ObjectID).Category <> ItemType.CategoryType.Snapshot)
    If lblnAllowView Then
      Dim lzReportingDbView As DBView = BuildReportingViewForItemType(lzNewItemType, rzCache, rzReportingDbAdmin.DBAccessor.DbInfo)
      rintResult = rzReportingDbAdmin.CreateView(lzReportingDbView, rzErr)
      If rintResult > 4 Then Return rintResult
    End If

    'Create Versionable Table and View
    If rzNewRawItemType.IsVersionable Then

      Dim lzReportingDbTableVersionable As DBTable = BuildReportingTableForItemTypeVersion(rzNewRawItemType)
      rintResult = rzReportingDbAdmin.CreateTable(lzReportingDbTableVersionable, rzErr)
      If rintResult > 4 Then Return rintResult

      If lblnAllowView Then
        Dim lzReportingDbView As DBView = BuildReportingViewForItemTypeVersion(lzNewItemType, rzCache, rzReportingDbAdmin.DBAccessor.DbInfo)
        rintResult = rzReportingDbAdmin.CreateView(lzReportingDbView, rzErr)
        If rintResult > 4 Then Return rintResult
      End If

    End If

    Return 0

  End Function

  ''' <summary>
  ''' Drops an item type's views and tables, each view before its table, first for items and then
  ''' for versions.
  ''' </summary>
  Public Shared Function DeleteItemType(ByVal rzCache As CacheBase, ByVal rzReportingDbAdmin As DBAdministrator, ByVal rzItemType As ItemType, ByVal rzErr As ErrorInfo) As Integer

    Dim rintResult As Integer
    ' Views are dropped only for types that would have had them, using the same root and Snapshot
    ' rule as when they were created.
    Dim rblnAllowView As Boolean = (Not rzItemType.IsRoot AndAlso rzCache.CITypes(rzItemType.ObjectID).Category <> ItemType.CategoryType.Snapshot)
    If rblnAllowView Then
      rintResult = rzReportingDbAdmin.DropView(rzItemType.ReportingDbViewName, rzErr)
      If rintResult > 4 Then Return rintResult
    End If

    rintResult = rzReportingDbAdmin.DropTable(rzItemType.ReportingDbTableName, rzErr)
    If rintResult > 4 Then Return rintResult

    If rzItemType.IsVersionable Then
      If rblnAllowView Then
        rintResult = rzReportingDbAdmin.DropView(rzItemType.ReportingDbViewNameVersionable, rzErr)
        If rintResult > 4 Then Return rintResult
      End If

      rintResult = rzReportingDbAdmin.DropTable(rzItemType.ReportingDbTableNameVersionable, rzErr)
      If rintResult > 4 Then Return rintResult
    End If

    Return 0

  End Function

  ''' <summary>
  ''' Drops either the item views or the version views of the listed types, chosen by the flag;
  ''' types without views are skipped.
  ''' </summary>
  Public Shared Function DropItemTypeViews(rzCache As CacheBase,
                                           rzReportingDbAdmin As DBAdministrator,
                                           rzItemTypeList As KeyList,
                                           rblnVersions As Boolean,
                                           rzErr As ErrorInfo) As Integer

    For Each lstrItemTypeId As String In rzItemTypeList
      Dim lzItemType As ItemType = rzCache.CITypes(lstrItemTypeId)
      Dim lblnAllowView As Boolean = Not lzItemType.IsRoot AndAlso rzCache.CITypes(lzItemType.ObjectID).Category <> ItemType.CategoryType.Snapshot
      If lblnAllowView Then
        Dim lstrName As String
        ' With the flag set, the version view name is used for every listed type, so the list
        ' should hold only versionable types.
        If rblnVersions Then
          lstrName = lzItemType.ReportingDbViewNameVersionable
        Else
          lstrName = lzItemType.ReportingDbViewName
        End If
        Dim rintResult As Integer = rzReportingDbAdmin.DropView(lstrName, rzErr)
        If rintResult > 4 Then Return rintResult
      End If
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Re-creates either the item views or the version views of the listed types, in list order,
  ''' stopping at the first failure.
  ''' </summary>
  Public Shared Function CreateItemTypeViews(rzCache As CacheBase,
                                             rzReportingDbAdmin As DBAdministrator,
                                             rzItemTypeList As KeyList,
                                             rblnVersions As Boolean,
                                             rzErr As ErrorInfo) As Integer

    For Each lstrItemTypeId As String In rzItemTypeList
      Dim lzItemType As ItemType = rzCache.CITypes(lstrItemTypeId)
      Dim lblnAllowView As Boolean = Not lzItemType.IsRoot AndAlso rzCache.CITypes(lzItemType.ObjectID).Category <> ItemType.CategoryType.Snapshot
      If lblnAllowView Then
        Dim rintResult As Integer
        If rblnVersions Then
          rintResult = rzReportingDbAdmin.CreateView(BuildReportingViewForItemTypeVersion(lzItemType, rzCache, rzReportingDbAdmin.DBAccessor.DbInfo), rzErr)
        Else
          rintResult = rzReportingDbAdmin.CreateView(BuildReportingViewForItemType(lzItemType, rzCache, rzReportingDbAdmin.DBAccessor.DbInfo), rzErr)
        End If
        If rintResult > 4 Then Return rintResult
      End If
    Next

    Return 0

  End Function

  ''' <summary>
  ''' Alters an item type's item table or version table, chosen by the flag, dropping the columns of
  ''' removed fields and adding those of new ones.
  ''' </summary>
  Public Shared Function UpdateItemTypeFields(ByVal rzCache As CacheBase,
                                              ByVal rzReportingDbAdmin As DBAdministrator,
                                              ByVal rzItemType As ItemType,
                                              ByVal rzAddedFields As FieldDefCollection,
                                              ByVal rzDeletedFields As FieldDefCollection,
                                              ByVal rblnIsVersion As Boolean,
                                              ByVal rzErr As ErrorInfo) As Integer

    Dim lstrTableName As String

    If rblnIsVersion Then
      lstrTableName = rzItemType.ReportingDbTableNameVersionable
    Else
      lstrTableName = rzItemType.ReportingDbTableName
    End If

    'Create a Table object for added columns
    Dim lzReportingDbTable As New DBTable(lstrTableName)
    For Each lzFieldDef As FieldDef In rzAddedFields
      AddColumn(lzReportingDbTable, lzFieldDef)
    Next

    'Create a Table object for deleted columns
    Dim lzDeletedReportingDbTable As New DBTable(lstrTableName)
    For Each lzFieldDef As FieldDef In rzDeletedFields
      AddColumn(lzDeletedReportingDbTable, lzFieldDef)
    Next

    'Drop deleted indexes and columns
    For Each lzDBIndex As DBIndex In lzDeletedReportingDbTable.Indexes
      Dim lintResult As Integer = rzReportingDbAdmin.DropIndex(lstrTableName, lzDBIndex, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    For Each lzDBColumn As DBColumn In lzDeletedReportingDbTable.Columns
      Dim lintResult As Integer = rzReportingDbAdmin.DropColumn(lstrTableName, lzDBColumn.Name, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    'Create added columns and indexes
    For Each lzDBColumn As DBColumn In lzReportingDbTable.Columns
      Dim lintResult As Integer = rzReportingDbAdmin.CreateColumn(lstrTableName, lzDBColumn, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    For Each lzDBIndex As DBIndex In lzReportingDbTable.Indexes
      Dim lintResult As Integer = rzReportingDbAdmin.CreateIndex(lstrTableName, lzDBIndex, rzErr)
      If lintResult > 4 Then Return lintResult
    Next

    Return 0

  End Function


End Class
