' Keeps one database's reference objects (buckets, types, links, valid links, life cycles,
' statuses, users, groups and roles) in the base class's in-memory collections. It also mirrors
' them in a local SQLite file, so a restart can reload them without asking the session. Start
' opens or builds the file and loads what the file holds for the DBID; it asks the session for the
' entire cache only when the file has no level for it. CheckForCacheUpdates later compares a level
' given by the caller with the held level. It then does nothing, reloads everything, or applies
' the session's changes and deletions, raising CacheObjectUpdate for each object. A separate store
' of general UI ObjectSpecs sits beside this and is replaced only by StartLocalCache and
' ClearGeneralCache.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Utilities
Imports System.IO
''' <summary>
''' Holds the reference objects of one database, keyed by DBID, both in memory and in a local
''' database file. Rows in LCA carry the DBID, object ID and serialized object text. LCC carries
''' one cache level per DBID. Several DBIDs can share one file, so every statement filters on
''' DBID.
''' </summary>
Public Class LocalCache
    Inherits CacheBase

    ''' <summary>
    ''' Store of general UI ObjectSpecs, kept apart from the reference objects; it is created only
    ''' at the end of a successful StartLocalCache, so the general-object members see Nothing before
    ''' then.
    ''' </summary>
    Private mzGeneralObjectCache As ObjectSpecs
    ''' <summary>
    ''' Connection to the local file, opened in StartLocalCache and then shared by LoadLocalCache,
    ''' RequestEntireCache and CheckForCacheUpdates; each StartLocalCache replaces it with a new
    ''' one.
    ''' </summary>
    Private mzCacheDBAccessor As DBAccessor
    Private mzSession As Session
    ''' <summary>
    ''' Folder holding the file; every path to the file is built by joining this and the file name
    ''' with a backslash.
    ''' </summary>
    Private mstrLocalCacheDir As String
    Private Const mcstrLocalCache As String = "LocalCache.mdb"
    ''' <summary>
    ''' Schema script name; it is looked up in the process's current directory, not in the cache
    ''' folder.
    ''' </summary>
    Private Const mcstrLocalCacheSchema As String = "LocalCache.sql"

    ''' <summary>
    ''' Raised by CheckForCacheUpdates after the new level is written but before the commit: one
    ''' event per changed object (Created or Update) and one per deleted ID (Delete, with Nothing as
    ''' the object).
    ''' </summary>
    Public Event CacheObjectUpdate(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzCacheObject As CacheObject)

    ''' <summary>
    ''' Only stores its arguments; nothing is opened or read until Start is called.
    ''' </summary>
    Public Sub New(ByRef rzSession As Session, ByRef rzCimeraDb As CimeraDb, ByVal rstrLocalCacheDir As String)
        MyBase.New(rzCimeraDb)
        mzSession = rzSession
        mstrLocalCacheDir = rstrLocalCacheDir
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, for example O'Neil
    ''' becomes O''Neil; Nothing gives an empty literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal rstrValue As String) As String
        If rstrValue Is Nothing Then
            Return ""
        End If
        Return rstrValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Retries in escalating steps and returns 0 when any retry succeeds, even though rzErr then
    ''' holds the recovery messages. Example: a first attempt returning 8 whose first recorded error
    ''' is not CIU041E adds CIU253, empties this DBID's rows and retries. If that also fails, CIU254
    ''' is added, the whole file is deleted and a third attempt is made; its failure returns
    ''' rzErr.RC. A CIU041E first error returns the original code with no retry.
    ''' </summary>
    Public Function Start(ByRef rzErr As ErrorInfo) As Integer
        Dim lintRC As Integer

        lintRC = StartLocalCache(rzErr)
        If lintRC > 4 AndAlso rzErr.Errors(0).MessageID <> "CIU041E" Then
            rzErr.AddError(CimeraUiError.CIU253(mstrLocalCacheDir & "\" & mcstrLocalCache, mzCimeraDb.DBID))
            ' The results of Empty here and of DeleteLocalCache below are overwritten by the next
            ' attempt, so neither outcome stops the retry.
            lintRC = LocalCache.Empty(mzCimeraDb.DBID, mstrLocalCacheDir, rzErr)

            lintRC = StartLocalCache(rzErr)
            If lintRC > 4 Then
                rzErr.AddError(CimeraUiError.CIU254(mstrLocalCacheDir & "\" & mcstrLocalCache))
                lintRC = DeleteLocalCache(rzErr)

                lintRC = StartLocalCache(rzErr)
                If lintRC > 4 Then
                    Return rzErr.RC
                End If
                Return 0

            End If
            Return 0

        End If
        Return lintRC

    End Function

    ''' <summary>
    ''' The order matters. The file is made if absent and the connection opened. The in-memory
    ''' collections and level are then reset, and the file's contents loaded. Only when that leaves
    ''' the level at 0 is the full set requested from the session. A return of 4 from LoadLocalCache
    ''' passes the &gt; 4 check and leaves the level at 0, which triggers that request.
    ''' </summary>
    Private Function StartLocalCache(ByRef rzErr As ErrorInfo) As Integer
        Dim lintRC As Integer

        ' Cache
        '
        Try
            If Not File.Exists(mstrLocalCacheDir & "\" & mcstrLocalCache) Then
                lintRC = RecopyBlankLocalCache(rzErr)
                If lintRC > 4 Then
                    Return rzErr.RC

                End If

            End If

            mzCacheDBAccessor = New DBAccessor(NewLocalCacheDbInfo(mstrLocalCacheDir), DBAccessor.ConnectionMode.Full)
            lintRC = mzCacheDBAccessor.Connect(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            ' Fresh collections, so a restart never mixes objects from an earlier start with those
            ' loaded now.
            mzCachedBuckets = New BucketCollection
            mzCachedTypes = New ItemTypes
            mzCachedLinks = New LinkCollection
            mzCachedValidLinks = New ValidLinkCollection
            mzCachedLifeCycles = New LifeCycleCollection
            mzCachedStatuses = New StatusCollection
            mzCachedUsers = New UserCollection
            mzCachedGroups = New GroupCollection
            mzCachedRoles = New RoleCollection
            ' Level 0 means nothing is held; LoadLocalCache and the check below both rely on
            ' starting from it.
            mintCurrentCacheLevel = 0
            lintRC = LoadLocalCache(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If
            If mintCurrentCacheLevel = 0 Then
                lintRC = RequestEntireCache(rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

            End If

            ' Instance Stuff
            '
            mzGeneralObjectCache = New ObjectSpecs

            Return 0

        Catch loError As LoadLocalCacheException
            ' LoadLocalCache reports every failure by throwing this type, which is mapped to
            ' CIU256 with the file path; any other exception becomes CIU001.
            Return rzErr.AddError(CimeraUiError.CIU256(loError, mstrLocalCacheDir & "\" & mcstrLocalCache))

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(loError))

        End Try

    End Function

    ''' <summary>
    ''' Deletes first so the blank database is made afresh. Its schema is taken from the
    ''' process's current directory, not from the application
    ''' folder. DirectoryInfo.Create does nothing when the folder already exists.
    ''' </summary>
    Private Function RecopyBlankLocalCache(ByRef rzErr As ErrorInfo) As Integer
        Dim lintRC As Integer

        ' A failed delete stops here with CIU250 already recorded by DeleteLocalCache.
        lintRC = DeleteLocalCache(rzErr)
        If lintRC > 4 Then
            Return lintRC

        End If

        Try
            Dim lzDir As DirectoryInfo = New DirectoryInfo(mstrLocalCacheDir)
            lzDir.Create()

            lintRC = CreateBlankLocalCache(mstrLocalCacheDir, rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If
            ' WITH VISTA, CANNOT PASS IN A DIRECTORY PATH FOR A MSACCESS DATABASE WITH THE READ ONLY ATTRIBUTE
            FileOperations.TurnOffReadOnly(mstrLocalCacheDir & "\" & mcstrLocalCache)

            Return 0

        Catch loError As Exception
            ' The message names both the schema script in the current directory and the target
            ' file, since the folder, the script or the new database may be the cause.
            Return rzErr.AddError(CimeraUiError.CIU251(loError, System.Environment.CurrentDirectory() & "\" & mcstrLocalCacheSchema, mstrLocalCacheDir & "\" & mcstrLocalCache))

        End Try

    End Function

    ''' <summary>
    ''' The local cache is an SQLite file reached through ODBC, the stand-in for the Access file.
    ''' The driver takes a plain path, so the name is joined with Path.Combine. Connect wants a
    ''' user id for every database but SQL Server, so a dummy one is given; SQLite ignores it.
    ''' </summary>
    Private Shared Function NewLocalCacheDbInfo(ByVal rstrLocalCacheDir As String) As DbInfo
        Return New DbInfo("Cache", DbInfo.DBSystemType.SQLITE, DbInfo.DBConnectionType.ODBC, False, _
                          "Driver=SQLite3;Database=" & Path.Combine(rstrLocalCacheDir, mcstrLocalCache) & ";", _
                          "", "Cache", "", "", "Cache", "", "")

    End Function

    ''' <summary>
    ''' Makes the blank database from the schema shipped with the UI, taken from the current
    ''' directory as the blank copy was. SQLite creates the file on connect. The driver runs one
    ''' statement at a time, so the script is split at each semicolon.
    ''' </summary>
    Private Shared Function CreateBlankLocalCache(ByVal rstrLocalCacheDir As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lzDBAccessor As DBAccessor
        Dim lintRC As Integer

        lzDBAccessor = New DBAccessor(NewLocalCacheDbInfo(rstrLocalCacheDir), DBAccessor.ConnectionMode.Full)
        lintRC = lzDBAccessor.Connect(rzErr)
        If lintRC > 4 Then
            Return lintRC

        End If

        For Each lstrSQL As String In File.ReadAllText(System.Environment.CurrentDirectory() & "\" & mcstrLocalCacheSchema).Split(";"c)
            ' Fragments holding only whitespace, such as the text after the last semicolon, are
            ' skipped rather than sent to the driver.
            If lstrSQL.Trim <> "" Then
                lintRC = lzDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::CreateBlankLocalCache", rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

            End If
        Next

        ' A fresh ErrorInfo keeps any disconnect error out of rzErr, so a built file is still
        ' reported as success.
        lzDBAccessor.Disconnect(New ErrorInfo)

        Return 0

    End Function

    ''' <summary>
    ''' Succeeds when the file is already absent; a delete that throws, for example on a file
    ''' another process holds open, becomes CIU250.
    ''' </summary>
    Private Function DeleteLocalCache(ByRef rzErr As ErrorInfo) As Integer

        Try
            If File.Exists(mstrLocalCacheDir & "\" & mcstrLocalCache) Then
                File.Delete(mstrLocalCacheDir & "\" & mcstrLocalCache)

            End If
            Return 0

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU250(loError, mstrLocalCacheDir & "\" & mcstrLocalCache))

        End Try

    End Function

    ''' <summary>
    ''' Removes only this DBID's rows from both tables in one transaction, leaving other databases'
    ''' rows in a shared file. It is Shared, so it can run without an instance or an open
    ''' connection. An absent file counts as already empty and returns 0. Every exit, the
    ''' absent-file return included, passes through the Finally, which records CIU249 when lintRC is
    ''' 4 or less and CIU252 otherwise.
    ''' </summary>
    Public Shared Function Empty(ByVal rstrDBID As String, ByVal rstrLocalCacheDir As String, ByRef rzErr As ErrorInfo) As Integer
        Dim lzDBAccessor As DBAccessor
        Dim lstrSQL As String
        Dim lintRC As Integer

        Try
            If Not File.Exists(rstrLocalCacheDir & "\" & LocalCache.mcstrLocalCache) Then
                Return 0

            End If

            lzDBAccessor = New DBAccessor(NewLocalCacheDbInfo(rstrLocalCacheDir), DBAccessor.ConnectionMode.Full)
            lintRC = lzDBAccessor.Connect(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lintRC = lzDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            ' With the level row gone as well, the next LoadLocalCache for this DBID returns 4, so
            ' the next start reloads everything from the session.
            lstrSQL = "DELETE FROM LCA WHERE LCADBID='" & SqlText(rstrDBID) & "'"
            lintRC = lzDBAccessor.ExecuteCommand(lstrSQL, False, "", rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lstrSQL = "DELETE FROM LCC WHERE LCCDBID='" & SqlText(rstrDBID) & "'"
            lintRC = lzDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::Empty", rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lintRC = lzDBAccessor.CommitTransaction(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lzDBAccessor.Disconnect(New ErrorInfo)

            Return 0

        Finally
            If lintRC > 4 Then
                rzErr.AddError(CimeraUiError.CIU252(rstrLocalCacheDir & "\" & mcstrLocalCache, rstrDBID))
            Else
                rzErr.AddError(CimeraUiError.CIU249(rstrLocalCacheDir & "\" & mcstrLocalCache, rstrDBID))
            End If
            ' A failed step returns with the connection still open, and with it the transaction;
            ' the disconnect rolls that back.
            If lzDBAccessor IsNot Nothing Then lzDBAccessor.Disconnect(New ErrorInfo)

        End Try

    End Function

    ''' <summary>
    ''' Replaces everything held for this DBID with the session's full set. Memory is cleared before
    ''' the transaction. Inside one transaction the file's rows are deleted and rewritten, and each
    ''' object is inserted as a row and added to memory in the same pass. The level row is written
    ''' last, so a partly written set is never committed with a level.
    ''' </summary>
    Private Function RequestEntireCache(ByRef rzErr As ErrorInfo) As Integer
        Dim lzCacheObjects As CacheObjects
        Dim lzCacheObject As CacheObject
        Dim lintCacheLevel As Integer
        Dim lstrSQL As String
        Dim lintRC As Integer
        Dim lintCount As Integer

        Try
            lzCacheObjects = Nothing
            ' On a return above 4 nothing in memory or in the file has been touched yet.
            lintRC = mzSession.GetEntireCache(mzCimeraDb.DBID, lzCacheObjects, lintCacheLevel, rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If


            ' Clear out the in memory cache objects in change specs...
            ' Do this before updating the local cache table because if an error occurs here in memory, 
            ' Then all we do is reconnect to the session and redo this with no ill effect on the local cache
            '
            mzCachedBuckets = New BucketCollection
            mzCachedTypes = New ItemTypes
            mzCachedLinks = New LinkCollection
            mzCachedValidLinks = New ValidLinkCollection
            mzCachedLifeCycles = New LifeCycleCollection
            mzCachedStatuses = New StatusCollection
            mzCachedUsers = New UserCollection
            mzCachedGroups = New GroupCollection
            mzCachedRoles = New RoleCollection

            lintRC = mzCacheDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If
            Try
                ' Since we are reloading the entire cache, clear out the entire local cache table
                '
                lstrSQL = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

                lstrSQL = "DELETE FROM LCC WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

                ' Recache
                '
                For lintCount = 1 To lzCacheObjects.Count
                    ' Objects are read by 1-based index up to Count.
                    lzCacheObject = lzCacheObjects.GetCacheObject(lintCount)

                    ' The serialized text is escaped by doubling single quotes inline, in the same
                    ' way SqlText escapes the IDs.
                    lstrSQL = "INSERT INTO LCA (LCADBID,LCAObjID,LCASerializedObject) VALUES " _
                            & "('" & SqlText(mzCimeraDb.DBID) & "'," _
                                & "'" & SqlText(lzCacheObject.ObjectID) & "'," _
                                & "'" & lzCacheObject.SerializeObject.ToString.Replace("'", "''") & "')"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::RequestEntireCache", rzErr)
                    If lintRC > 4 Then
                        Return lintRC

                    End If

                    ' False is the argument CheckForCacheUpdates also passes for objects not yet
                    ' held; memory was emptied above, so none is held here.
                    Me.AddCacheObject(lzCacheObject, False)
                Next
                ' Called once after every object is in memory, as LoadLocalCache and
                ' CheckForCacheUpdates also do after their adds.
                mzCachedTypes.BuildAllPending()

                ' The in-memory level is set before the level row is written and before the
                ' commit.
                mintCurrentCacheLevel = lintCacheLevel

                ' The level is an integer concatenated directly, so it needs no quoting.
                lstrSQL = "INSERT INTO LCC (LCCDBID,LCCCacheLevel) VALUES('" & SqlText(mzCimeraDb.DBID) & "'," & lintCacheLevel & ")"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

                lintRC = mzCacheDBAccessor.CommitTransaction(rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

            Finally
                ' Any failing step inside the transaction adds CIU127 on top of its own error,
                ' and a step that failed or threw leaves the transaction open until it is rolled
                ' back here.
                If lintRC > 4 Then
                    rzErr.AddError(CimeraUiError.CIU127(mstrLocalCacheDir & "\" & mcstrLocalCache))

                End If
                If mzCacheDBAccessor.InTransaction Then mzCacheDBAccessor.RollbackTransaction(rzErr)

            End Try

            Return 0

        Catch loError As Exception
            ' Exceptions from the session call or from the inner Try end up here as CIU001, after
            ' the inner Finally has rolled back any open transaction.
            Return rzErr.AddError(CimeraUiError.CIU001(loError))

        End Try

    End Function

    ''' <summary>
    ''' Compares the caller's level with the held one. Equal means nothing to do, lower is treated
    ''' as a reset and everything is reloaded, and higher fetches only the changes. Example: with 10
    ''' held, a caller level of 12 takes the incremental path, while 7 calls RequestEntireCache.
    ''' </summary>
    Public Function CheckForCacheUpdates(ByVal rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer
        Dim lzCacheObjects As CacheObjects
        Dim lintNewCacheLevel As Integer
        Dim lstrDeleted As String
        Dim lzCacheObject As CacheObject
        Dim lstrSQL As String
        Dim lintRC As Integer
        Dim lintCount As Integer
        Dim lzCacheUpdates As KeyedCollection
        Dim lzDeletedObjIDs As KeyList

        Try
            If rintCacheLevel = mintCurrentCacheLevel Then
                Return 0

            End If

            If rintCacheLevel < mintCurrentCacheLevel Then
                Return RequestEntireCache(rzErr)

            End If

            lzCacheObjects = Nothing
            lstrDeleted = Nothing
            ' The held level is passed to the session as the starting point, and lintNewCacheLevel
            ' is the value later written to LCC and memory.
            lintNewCacheLevel = mintCurrentCacheLevel
            lintRC = mzSession.GetCacheUpdates(mzCimeraDb.DBID, lzCacheObjects, lstrDeleted, lintNewCacheLevel, rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lintRC = mzCacheDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            ' Records, keyed by the loop index as text, which objects were not held before, so the
            ' events below can tell Created from Update after memory has already changed.
            lzCacheUpdates = New KeyedCollection
            Try
                For lintCount = 1 To lzCacheObjects.Count
                    lzCacheObject = lzCacheObjects.GetCacheObject(lintCount)

                    ' Deleting and then inserting replaces the row whether or not one existed, so
                    ' new and changed objects take the same path.
                    lstrSQL = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "' AND LCAObjID='" & SqlText(lzCacheObject.ObjectID) & "'"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "", rzErr)
                    If lintRC > 4 Then
                        Return lintRC

                    End If

                    lstrSQL = "INSERT INTO LCA (LCADBID,LCAObjID,LCASerializedObject) VALUES " _
                                & "('" & SqlText(mzCimeraDb.DBID) & "'," _
                                    & "'" & SqlText(lzCacheObject.ObjectID) & "'," _
                                    & "'" & lzCacheObject.SerializeObject.ToString.Replace("'", "''") & "')"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::CheckForCacheUpdates", rzErr)
                    If lintRC > 4 Then
                        Return lintRC

                    End If

                    If Me.Exists(lzCacheObject.ObjectID) Then
                        Me.AddCacheObject(lzCacheObject, True)

                    Else
                        Me.AddCacheObject(lzCacheObject, False)
                        lzCacheUpdates.Add(True, lintCount.ToString)

                    End If

                Next

                ' The deleted IDs arrive as one string parsed by KeyList; an ID not held in memory
                ' still has its row deleted and still raises a Delete event.
                lzDeletedObjIDs = New KeyList(lstrDeleted)
                For Each lstrObjID As String In lzDeletedObjIDs
                    lstrSQL = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "' AND LCAObjID='" & SqlText(lstrObjID) & "'"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::CheckForCacheUpdates", rzErr)
                    If lintRC > 4 Then
                        Return lintRC

                    End If

                    If Me.Exists(lstrObjID) Then
                        Me.RemoveCacheObject(lstrObjID)

                    End If

                Next

                ' Do this at the end just in case any failure in the above prior to here should not update the CacheLevel
                '
                mzCachedTypes.BuildAllPending()

                ' The level row is updated in place, in the same transaction as the object rows.
                lstrSQL = "UPDATE LCC SET LCCCacheLevel=" & lintNewCacheLevel & " WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrSQL, False, "LocalCache::CheckForCacheUpdates", rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

                ' The memory level changes only after every row and the level row are written, but
                ' before the commit below.
                mintCurrentCacheLevel = lintNewCacheLevel

                ' Events are raised inside the open transaction, so handlers run before the commit
                ' and see memory already updated.
                For lintCount = 1 To lzCacheObjects.Count
                    lzCacheObject = lzCacheObjects.GetCacheObject(lintCount)
                    If lzCacheUpdates.Exists(lintCount.ToString) Then
                        RaiseEvent CacheObjectUpdate(ObjectAction.Created, lzCacheObject.ObjectID, lzCacheObject)

                    Else
                        RaiseEvent CacheObjectUpdate(ObjectAction.Update, lzCacheObject.ObjectID, lzCacheObject)

                    End If
                Next

                For Each lstrObjID As String In lzDeletedObjIDs
                    RaiseEvent CacheObjectUpdate(ObjectAction.Delete, lstrObjID, Nothing)
                Next

                lintRC = mzCacheDBAccessor.CommitTransaction(rzErr)
                If lintRC > 4 Then
                    Return lintRC

                End If

            Finally
                ' CIU255 marks any failure inside the transaction on top of the step's own error.
                ' An open transaction is then rolled back, while the memory changes made so far
                ' stay in place.
                If lintRC > 4 Then
                    rzErr.AddError(CimeraUiError.CIU255(mstrLocalCacheDir & "\" & mcstrLocalCache))

                End If
                If mzCacheDBAccessor.InTransaction Then mzCacheDBAccessor.RollbackTransaction(rzErr)

            End Try

            Return 0

        Catch loError As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(loError))

        End Try

    End Function

    ''' <summary>
    ''' Returns 4, not an error, when LCC has no row or a 0 level for this DBID; StartLocalCache
    ''' takes that as the cue to request everything from the session. Otherwise it adds every LCA
    ''' row for the DBID to memory and adopts the stored level. Any exception is rethrown as
    ''' LoadLocalCacheException carrying the file path.
    ''' </summary>
    Private Function LoadLocalCache(ByRef rzErr As ErrorInfo) As Integer
        Dim lzReader As IDataReader = Nothing
        Dim lzCacheObject As CacheObject
        Dim lintLoadedCacheLevel As Integer
        Dim lstrSQL As String
        Dim lintRC As Integer

        Try
            lstrSQL = "SELECT LCCCacheLevel FROM LCC WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
            lintRC = mzCacheDBAccessor.ExecuteQuery(lstrSQL, lzReader, False, "LocalCache::LoadLocalCache", rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            lintLoadedCacheLevel = 0    ' 0=Default value
            ' Only the first row is read; with no row the level stays 0.
            If lzReader.Read Then
                lintLoadedCacheLevel = lzReader.GetInt32(0)

            End If

            ' Closed before the same variable is reused for the object query.
            lzReader.Close()

            If lintLoadedCacheLevel = 0 Then
                Return 4

            End If

            If mintCurrentCacheLevel = lintLoadedCacheLevel Then
                Return 0

            End If

            lstrSQL = "SELECT LCAObjID,LCASerializedObject FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "'"
            lintRC = mzCacheDBAccessor.ExecuteQuery(lstrSQL, lzReader, False, "LocalCache::LoadLocalCache", rzErr)
            If lintRC > 4 Then
                Return lintRC

            End If

            While lzReader.Read()
                ' Only column 1, the serialized text, is used; the class name inside it chooses
                ' the type to build.
                lzCacheObject = DeSerializeCacheObject(lzReader.GetString(1))
                MyBase.AddCacheObject(lzCacheObject, False)
            End While

            lzReader.Close()

            mzCachedTypes.BuildAllPending()
            mintCurrentCacheLevel = lintLoadedCacheLevel

            Return 0

        Catch loError As Exception
            Throw New LoadLocalCacheException(mstrLocalCacheDir & "\" & mcstrLocalCache, loError.ToString)

        Finally
            ' Closes a reader left open when an exception came between its query and its Close.
            If Not lzReader Is Nothing AndAlso Not lzReader.IsClosed Then
                lzReader.Close()

            End If

        End Try

    End Function

#Region " De/Serialization Routines "

    ''' <summary>
    ''' Rebuilds an object from its serialized text by matching the class name it carries against
    ''' the short names of the nine cached types. Any other name throws ArgumentException, which
    ''' LoadLocalCache turns into a LoadLocalCacheException.
    ''' </summary>
    Public Shared Function DeSerializeCacheObject(ByVal rstrSerializedObject As String) As CacheObject
        Dim lzSerializedObject As SerializedObject

        lzSerializedObject = New SerializedObject(rstrSerializedObject)
        Select Case lzSerializedObject.ClassName
            Case GetType(Bucket).Name
                Return New Bucket(lzSerializedObject)

            Case GetType(ItemType).Name
                Return New ItemType(lzSerializedObject)

            Case GetType(Link).Name
                Return New Link(lzSerializedObject)

            Case GetType(ValidLink).Name
                Return New ValidLink(lzSerializedObject)

            Case GetType(LifeCycle).Name
                Return New LifeCycle(lzSerializedObject)

            Case GetType(Status).Name
                Return New Status(lzSerializedObject)

            Case GetType(User).Name
                Return New User(lzSerializedObject)

            Case GetType(Group).Name
                Return New Group(lzSerializedObject)

            Case GetType(Role).Name
                Return New Role(lzSerializedObject)

            Case Else
                Throw New ArgumentException("Invalid argument value: " & lzSerializedObject.ClassName, NameOf(rstrSerializedObject))
        End Select

    End Function


#End Region

#Region " General Object Caching (UI Based) "

    ''' <summary>
    ''' Both lookups go to the general ObjectSpecs store, which is Nothing until a start has
    ''' succeeded.
    ''' </summary>
    Public Function GetObjectSpec(ByVal rstrObjID As String) As ObjectSpec
        Return CacheBase.GetObjectSpec(rstrObjID, mzGeneralObjectCache)

    End Function

    Public Function GetCimeraObject(ByVal rstrObjID As String) As CimeraObject
        Return MyBase.GetCimeraObject(rstrObjID, mzGeneralObjectCache)

    End Function

    Public Sub AddGeneralObject(ByVal rzGeneralObject As ObjectSpec)
        mzGeneralObjectCache.AddOrUpdate(rzGeneralObject)

    End Sub

    Public Sub ClearGeneralCache()
        ' A new instance replaces the old one; a reference taken earlier from
        ' GetGeneralObjectCache keeps the old contents.
        mzGeneralObjectCache = New ObjectSpecs

    End Sub

    Public ReadOnly Property GetGeneralObjectCache() As ObjectSpecs
        Get
            ' Returns the live store, not a copy, so callers' changes reach this cache.
            GetGeneralObjectCache = mzGeneralObjectCache

        End Get
    End Property


#End Region

End Class
