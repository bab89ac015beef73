Imports ZalvaRen.Cimera.Common

Public Class CIReader
	Inherits MarshalByRefObject

#Region "Members"

	Private mirdr As System.Data.IDataReader
	Private mzQuery As CIQuery
	Private mzCI As LiveObject
	Private mzCIStem As LiveObject	' When a query is performed with a ChildRelType flag, e.g. tasks, we are frequently returning a child object along with a stem.  This member enables us to record a link back to that stem.  A single CI can only have one stem, although a stem may have multiple children.
	Private mzCIParentObjSpec As ObjectSpec
	Private mintBatchProcessedCount As Integer
	Private mstrDiagnosticSQL As String

#End Region

#Region "Constructors"

	Public Sub New(ByVal rzQuery As CIQuery, ByVal rirdr As System.Data.IDataReader, ByVal rstrDiagnosticSQL As String)
		mzQuery = rzQuery
		mirdr = rirdr
		mstrDiagnosticSQL = rstrDiagnosticSQL
	End Sub

#End Region

#Region "Methods"

	Public Function Read() As Boolean
		' Fetches the next record from the underlying datareader and populates mzCI, optionally mzCIStem and mzCIParentObjSpec.  Returns TRUE if successful, FALSE otherwise.
		Dim bReturn As Boolean = False

		'Test the IDataReader is still usable.
		If mirdr IsNot Nothing Then
			If Not mirdr.IsClosed Then
				' ... in a usable state, all good read the next row.
				bReturn = mirdr.Read()
			End If
		End If
		'Test we have a record to build the CI with.
		If bReturn = True Then
			'This is a successful read.
			CIControl.BuildCIFromRecord(mirdr, mzQuery, mzCI, mzCIStem, mzCIParentObjSpec)
		Else
			'End Of File, set everything to Nothing.
			mzCI = Nothing
			' Clearing these stops CI and CIStem from still showing the last row after the end
			' is reached.
			mzCIStem = Nothing
			mzCIParentObjSpec = Nothing
		End If
		Return bReturn
	End Function
	Public Function ReadBatch(ByVal rintNumberOfRecordsToRead As Integer, ByRef rzCIs As LiveObjects, ByRef rzCIStems As LiveObjects) As Boolean
		' Fetches up to rintNumberOfRecordsToRead from the underlying datareader
		' Populates rzCIs with LiveObjects built from the records
		' Populates rzCIStems with the related stems of CIs with relationship type flags set in the query, if any
		' Returns TRUE if at least one record was read and processed into a CI, FALSE otherwise.

		Dim intProcessedCount As Integer = 0

		' Both collections are always replaced, even when no row is read, so callers never see
		' items from an earlier batch.
		rzCIs = New LiveObjects
		rzCIStems = New LiveObjects
		' A count of zero or less reads nothing and returns False.
		Do While intProcessedCount < rintNumberOfRecordsToRead
			If Not Read() Then
				Exit Do
			End If
			intProcessedCount += 1
			' This running total is never reset, so it counts every row read across all
			' batches and single reads.
			mintBatchProcessedCount += 1
			rzCIs.Add(mzCI)
			If mzCIStem IsNot Nothing Then
				' Several child rows can share one stem, so each stem is added only once.
				rzCIStems.AddIfNotPresent(mzCIStem)
			End If
		Loop

		Return (intProcessedCount > 0)
	End Function
	Public Sub Close()
		If mirdr IsNot Nothing Then
			If Not mirdr.IsClosed Then
				mirdr.Close()
				' After this, Read finds no reader and returns False.
				mirdr = Nothing
			End If
		End If
	End Sub

#End Region

#Region "Properties"

	Public ReadOnly Property CI As LiveObject
		Get
			CI = mzCI
		End Get
	End Property
	Public ReadOnly Property CIStem As LiveObject
		Get
			CIStem = mzCIStem
		End Get
	End Property
	Public ReadOnly Property BatchProcessedCount As Integer
		Get
			Return mintBatchProcessedCount
		End Get
	End Property
	Public ReadOnly Property DiagnosticSQL As String
		Get
			DiagnosticSQL = mstrDiagnosticSQL
		End Get
	End Property

#End Region

End Class
