Option Explicit On
Option Strict On

''' <summary>
''' <see cref="CimeraDataManager"/> is the default implementation of <see cref="ICimeraDataManager"/>,
''' and performs all data changes to Cimera items.
''' </summary>
Public Class CimeraDataManager
	Implements ICimeraDataManager

	' Both connection readonly and readwrite modes can be used for normal read-only operations.
	' Only a full readwrite connection mode can be used to save changes to the database and
	' to the shared server-side cache.
	Public Enum Mode
		''' <summary>
		''' ReadWrite and ReadWriteNoTransaction both open a full-transaction connection, but
		''' only ReadWrite starts a transaction and queues cache and RAM updates for release at
		''' Commit.
		''' </summary>
		[ReadOnly]
		ReadWrite
		ReadWriteNoTransaction
	End Enum

	Private meMode As Mode
	Private mzCache As Cache
	Private mzRAM As ResourceAccessManager
	Private mzDBAccessor As Common.DBAccessor
	Private mzTransactionCacheUpdates As PendingCacheUpdateList
	Private mzTransactionRAMUpdates As PendingRAMUpdateList

	Private mblnStarted As Boolean
	''' <summary>
	''' Shared cache level captured at Start; Commit compares it with the cache's current level
	''' and cancels if another writer has moved it on.
	''' </summary>
	Private mintInitialCacheLevel As Integer
	''' <summary>
	''' Advanced once per create, update or delete. For example, starting at 10, three changes
	''' are stamped 11, 12 and 13, and Commit passes 13 to the cache.
	''' </summary>
	Private mintCurrentCacheLevel As Integer

	''' <summary>
	''' Default constructor for <see cref="CimeraDataManager"/>.
	''' </summary>
	''' <param name="rzCimeraDb">The <see cref="Common.CimeraDb"/> to connect to.</param>
	Friend Sub New(rzCimeraDb As Common.CimeraDb)
		' Read-only instances get no cache or resource access manager, so the cache and RAM
		' methods cannot be used on them.
		Me.New(rzCimeraDb, [Mode].ReadOnly, Nothing, Nothing)
	End Sub

	''' <summary>
	''' Creates a new instance of <see cref="CimeraDataManager"/> in the given mode with 
	''' the given cache and resource access manager.
	''' </summary>
	''' <param name="reMode">The data mode to work in.</param>
	''' <param name="rzCache">Optional. The cache to check for data updates. Required for <paramref name="reMode"/> = <see cref="Mode.ReadWrite"/> or <see cref="Mode.ReadWriteNoTransaction"/>.</param>
	''' <param name="rzRAM">Optional. The resource access manager to check for data updates. Required for <paramref name="reMode"/> = <see cref="Mode.ReadWrite"/> or <see cref="Mode.ReadWriteNoTransaction"/>.</param>
	Friend Sub New(rzCimeraDb As Common.CimeraDb, reMode As Mode, rzCache As Cache, rzRAM As ResourceAccessManager)

		meMode = reMode
		mzCache = rzCache
		mzRAM = rzRAM

		mblnStarted = False

		Select Case meMode
			Case [Mode].ReadOnly
				mzDBAccessor = New Common.DBAccessor(rzCimeraDb.MainDb, Common.DBAccessor.ConnectionMode.conReadOnly)
			Case [Mode].ReadWrite, [Mode].ReadWriteNoTransaction
				mzDBAccessor = New Common.DBAccessor(rzCimeraDb.MainDb, Common.DBAccessor.ConnectionMode.conFullTransaction)
		End Select

	End Sub

	''' <summary>
	''' Initializes this <see cref="CimeraDataManager"/> and readies it to perform data changes.
	''' </summary>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Friend Function Start(ByRef rzErr As Common.ErrorInfo) As Integer

		' An instance can only be started once until Commit or Cancel clears the flag.
		If mblnStarted Then
			Return rzErr.AddError(CimeraServerError.CIS097())
		End If

		Dim lintResult As Integer

		' First connect to the database:
		lintResult = mzDBAccessor.Connect(rzErr)

		' Results above 4 are failures; 4 or below still let Start continue.
		If lintResult > 4 Then
			Return lintResult
		End If

		' Start a transaction:
		Select Case meMode

			Case [Mode].ReadWrite

				' The snapshot is taken before the transaction opens, so any cache change made
				' by others from here on is caught at Commit.
				If mzCache IsNot Nothing Then
					mintInitialCacheLevel = mzCache.CacheLevel
					mintCurrentCacheLevel = mintInitialCacheLevel
					mzTransactionCacheUpdates = New PendingCacheUpdateList()
				End If

				lintResult = mzDBAccessor.StartTransaction(rzErr)

				' On failure mblnStarted stays False, so Commit and Cancel reject this
				' instance.
				If lintResult > 4 Then
					Return lintResult
				End If

				mzTransactionRAMUpdates = New PendingRAMUpdateList()

			' No update lists are created in these modes, so the create, update, delete and
			' AddRAMAction calls need ReadWrite.
			Case [Mode].ReadOnly, [Mode].ReadWriteNoTransaction
				' Read only mode - no transaction required

		End Select

		' All done - ready for data updates!
		mblnStarted = True
		Return 0

	End Function

	''' <summary>
	''' Commits all changes made by this <see cref="CimeraDataManager"/>
	''' </summary>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function Commit(ByRef rzErr As Common.ErrorInfo) As Integer _
	 Implements ICimeraDataManager.Commit

		Try
			Dim lintResult As Integer

			If Not mblnStarted Then
				Return rzErr.AddError(CimeraServerError.CIS094())
			End If

			Select Case meMode

				Case [Mode].ReadWrite
					' The following check was done because we found when labels
					' were added for the first time to an order item they didn't
					' show up in the cached label list and the DB list of labels.
					' Obviously (when compared to the DB), there was a cache level
					' mismatch.  This was happening because the label cache
					' level was not incremented so that when the order item cache
					' level was incremented the cache level mismatch resulted.  This
					' only resulted with new labels, once added, when an existing
					' label was added, all was fine.  We fixed this problem by
					' adding an increment call in cicusadm.asp label routines but
					' we still want to check that the original and current cache
					' level's are the same.  We have to do this because it is normally
					' possible for a value update to make it through the LoadStart/End
					' sequence that creates a cache update.
					If mintInitialCacheLevel <> mzCache.CacheLevel Then
						lintResult = rzErr.AddError(CimeraServerError.CIS096())
						' Cancel rolls back and sets mzDBAccessor to Nothing, so the Finally
						' block skips its own disconnect.
						Cancel(rzErr)
						Return lintResult
					End If

					If mzDBAccessor.InTransaction Then
						lintResult = mzDBAccessor.CommitTransaction(rzErr)

						If lintResult > 4 Then
							' The database rejected the changes, so the queued updates are
							' dropped and never reach the cache or RAM.
							mzTransactionCacheUpdates = Nothing
							mzTransactionRAMUpdates = Nothing
							Return lintResult
						End If
					End If

				Case [Mode].ReadOnly, [Mode].ReadWriteNoTransaction
					' Do nothing for read-only mode

			End Select

			mzDBAccessor.Disconnect(rzErr)

			' Now release changes to cache and RAM
			Select Case meMode

				' Updates are released only after the database commit succeeded, so the shared
				' cache never holds uncommitted changes.
				Case [Mode].ReadWrite
					If mzTransactionCacheUpdates IsNot Nothing Then
						' mintCurrentCacheLevel is the highest level stamped on any change in
						' this transaction.
						mzCache.ProcessPendingCacheUpdates(mzTransactionCacheUpdates, mintCurrentCacheLevel)
						mzTransactionCacheUpdates = Nothing
					End If
					If mzTransactionRAMUpdates IsNot Nothing Then
						mzRAM.ProcessPendingRAMUpdates(mzTransactionRAMUpdates)
						mzTransactionRAMUpdates = Nothing
					End If
				Case [Mode].ReadOnly, [Mode].ReadWriteNoTransaction
					' Do nothing for read-only mode - there are no changes to release

			End Select

			Return 0

		Finally
			' Close the connection if it hasn't already been closed
			If mzDBAccessor IsNot Nothing Then
				If mzDBAccessor.IsConnected Then
					mzDBAccessor.Disconnect(rzErr)
				End If
				' Runs on every exit, including early returns and exceptions. Afterwards the
				' instance has no accessor and is not started.
				mzDBAccessor = Nothing
			End If

			mblnStarted = False
		End Try
	End Function

	''' <summary>
	''' Cancels all changes made by this <see cref="CimeraDataManager"/>
	''' </summary>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function Cancel(ByRef rzErr As Common.ErrorInfo) As Integer _
	 Implements ICimeraDataManager.Cancel

		If Not mblnStarted Then
			Return rzErr.AddError(CimeraServerError.CIS095())
		End If

		' Only ReadWrite mode opens a transaction; the other modes just disconnect.
		If mzDBAccessor.InTransaction Then
			mzDBAccessor.RollbackTransaction(rzErr)
		End If

		mzTransactionCacheUpdates = Nothing
		mzTransactionRAMUpdates = Nothing

		mblnStarted = False

		mzDBAccessor.Disconnect(rzErr)
		mzDBAccessor = Nothing

		Return 0

	End Function

	''' <summary>
	''' Creates a new <see cref="Common.CacheObject"/> (equal to <see cref="Cache.CreateCacheObject"/>) and
	''' records the creation in the database.
	''' </summary>
	''' <param name="rzCacheObject">The <see cref="Common.CacheObject"/> to create. Will be set with its creation information.</param>
	''' <param name="rzUser">The <see cref="Common.User"/> that is requesting the creation.</param>
	''' <param name="rzActivity">The <see cref="Common.Activity"/> that the <paramref name="rzUser"/> is currently performing.</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function CreateCacheObject(rzCacheObject As Common.CacheObject, rzUser As Common.User, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer _
	 Implements ICimeraDataManager.CreateCacheObject
		Dim lintResult As Integer

		' The level is taken before the work is done. A failed call still consumes a number,
		' so the levels can have gaps.
		mintCurrentCacheLevel += 1

		rzCacheObject.CacheUpdateLevel = mintCurrentCacheLevel

		lintResult = CacheObjectControl.CreateCacheObject(mzCache, mzDBAccessor, rzUser, rzActivity, rzCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		' Queued only after the cache object change succeeded. If RecordCacheUpdate then
		' fails, the entry stays queued until Cancel discards it.
		mzTransactionCacheUpdates.Add(New PendingCacheUpdate(PendingCacheUpdate.CacheAction.eAdd, rzCacheObject.ObjectID, rzCacheObject))

		lintResult = CacheLevelControl.RecordCacheUpdate(mzDBAccessor, CacheLevelControl.CacheObjectAction.eCreate, rzCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		Return 0

	End Function

	''' <summary>
	''' Updates a <see cref="Common.CacheObject"/> in the Cache (equal to <see cref="Cache.UpdateCacheObject"/>) and
	''' records the update in the database.
	''' </summary>
	''' <param name="rzUpdatedCacheObject">The <see cref="Common.CacheObject"/> to update. Will be set with its update information.</param>
	''' <param name="rzActivity">The <see cref="Common.Activity"/> that is currently performing the update.</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function UpdateCacheObject(rzUpdatedCacheObject As Common.CacheObject, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer _
	 Implements ICimeraDataManager.UpdateCacheObject

		Dim lintResult As Integer
		Dim lzOldCacheObject As Common.CacheObject

		mintCurrentCacheLevel += 1

		rzUpdatedCacheObject.CacheUpdateLevel = mintCurrentCacheLevel

		lzOldCacheObject = Nothing
		If TypeOf rzUpdatedCacheObject Is Common.ItemType Then
			' An item type's previous state is read from CITypes.RawItemTypes, not from the
			' general cached-object lookup.
			lzOldCacheObject = mzCache.CITypes.RawItemTypes(rzUpdatedCacheObject.ObjectID)
		Else
			lzOldCacheObject = mzCache.GetCachedObject(rzUpdatedCacheObject.ObjectID)
		End If

		lintResult = CacheObjectControl.UpdateCacheObject(mzCache, mzDBAccessor, rzActivity, lzOldCacheObject, rzUpdatedCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		mzTransactionCacheUpdates.Add(New PendingCacheUpdate(PendingCacheUpdate.CacheAction.eUpdate, rzUpdatedCacheObject.ObjectID, rzUpdatedCacheObject))

		lintResult = CacheLevelControl.RecordCacheUpdate(mzDBAccessor, CacheLevelControl.CacheObjectAction.eUpdate, rzUpdatedCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		Return 0

	End Function

	''' <summary>
	''' Deletes a <see cref="Common.CacheObject"/> from the Cache (equal to <see cref="Cache.DeleteCacheObject"/>) and
	''' records the deletion in the database.
	''' </summary>
	''' <param name="rzCacheObject">The <see cref="Common.CacheObject"/> to update. Will be set with its deletion information.</param>
	''' <param name="rzActivity">The <see cref="Common.Activity"/> that is currently performing the deletion.</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function DeleteCacheObject(rzCacheObject As Common.CacheObject, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer _
	 Implements ICimeraDataManager.DeleteCacheObject
		Dim lintResult As Integer

		mintCurrentCacheLevel += 1

		rzCacheObject.CacheUpdateLevel = mintCurrentCacheLevel

		lintResult = CacheObjectControl.DeleteCacheObject(mzCache, mzDBAccessor, rzActivity, rzCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		mzTransactionCacheUpdates.Add(New PendingCacheUpdate(PendingCacheUpdate.CacheAction.eDelete, rzCacheObject.ObjectID, rzCacheObject))

		lintResult = CacheLevelControl.RecordCacheUpdate(mzDBAccessor, CacheLevelControl.CacheObjectAction.eDelete, rzCacheObject, rzErr)

		If lintResult > 4 Then
			Return lintResult
		End If

		Return 0

	End Function

	''' <summary>
	''' Adds an external change to the list of actions to be performed when this <see cref="CimeraDataManager"/>
	''' is committed (equal to <see cref="ResourceAccessManager.ProcessRAMAction"/>). This does <b>not</b> track
	''' these changes in the database - it is assumed whatever task these changes are associated with records
	''' itself in the database.
	''' </summary>
	''' <param name="rzRAMAction">The external change to include when the <see cref="CimeraDataManager"/> is committed.</param>
	Public Sub AddRAMAction(rzRAMAction As PendingRAMUpdate)
		' Needs a started ReadWrite instance; in the other modes the list is Nothing.
		mzTransactionRAMUpdates.Add(rzRAMAction)
	End Sub

	''' <summary>
	''' The current <see cref="DBAccessor"/> being used for data retrieval and updating.
	''' </summary>
	Public ReadOnly Property DBAccessor As Common.DBAccessor
		Get
			' Nothing after Commit or Cancel.
			Return mzDBAccessor
		End Get
	End Property

	''' <summary>
	''' Whether or not this <see cref="CimeraDataManager"/> has been started.
	''' </summary>
	Public ReadOnly Property IsStarted As Boolean _
	 Implements ICimeraDataManager.IsStarted
		Get
			Return mblnStarted
		End Get
	End Property

End Class
