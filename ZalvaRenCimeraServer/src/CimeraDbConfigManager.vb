Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml

''' <summary>
''' Manages the set of <see cref="CimeraDb"/> that are available for use.
''' </summary>
''' <remarks>
''' The database configuration is an XML file located at %COMMON_APP_DATA_DIR%\ZalvaRen\Cimera\Server\CimeraDB.Config
''' </remarks>
Public Class CimeraDbConfigManager

	Private mstrConfigFilePath As String
	''' <summary>
	''' Nothing until LoadDBConfig succeeds; until then the add, update and delete methods throw
	''' InvalidOperationException.
	''' </summary>
	Private mzDbs As Common.CimeraDbCollection

	Public Const DBCONFIG_FILE_NAME As String = "CimeraDB.Config"

	Public Sub New(rstrFilePath As String)
		mstrConfigFilePath = rstrFilePath
	End Sub

	Public Sub New()
		Me.New(GetDefaultConfigFilePath())
	End Sub

	''' <summary>
	''' Gets the absolute file path for the existing Cimera DB configuration file.
	''' </summary>
	''' <returns>The config file absolute path.</returns>
	Public Shared Function GetDefaultConfigFilePath() As String
		' CommonApplicationData is shared by all users, so every server process reads the same
		' file.
		Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZalvaRen\Cimera\Server\" & DBCONFIG_FILE_NAME
	End Function

	''' <summary>
	''' Loads the XML DBConfig file and validates that the XML file is correctly formatted.
	''' </summary>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function LoadDBConfig(rzErr As Common.ErrorInfo) As Integer
		Dim loDocument As XmlDocument
		Dim loXDBs As XmlNodeList
		Dim lzDBs As Common.CimeraDbCollection
		Dim lzDb As Common.CimeraDb
		Dim lXDB As XmlNode

		' Does the config file exist?
		If Not File.Exists(mstrConfigFilePath) Then
			' A missing file is reported as an error rather than treated as an empty list.
			Return rzErr.AddError(Common.CimeraError.CIM106(mstrConfigFilePath))
		End If

		' Load the configuration into the XmlDocument object.
		loDocument = New XmlDocument()
		Try
			' Only malformed XML is reported through rzErr; I/O and access errors propagate to
			' the caller.
			loDocument.Load(mstrConfigFilePath)
		Catch ex As XmlException
			Return rzErr.AddError(Common.CimeraError.CIM105(mstrConfigFilePath, ex))
		End Try

		' Read each database address:
		loXDBs = loDocument.DocumentElement.SelectNodes("/Databases/Database")
		lzDBs = New Common.CimeraDbCollection(mstrConfigFilePath)

		For Each lXDB In loXDBs
			Try
				lzDb = New Common.CimeraDb(lXDB)
			Catch caEx As Common.CimeraDbAttributeException
				' One bad entry aborts the whole load, and mzDbs keeps its previous contents.
				Return rzErr.AddError(Common.CimeraError.CIM188(mstrConfigFilePath, caEx.Message, lXDB.OuterXml))
			End Try
			lzDBs.Add(lzDb)
		Next

		' Replaced only after every entry has parsed.
		mzDbs = lzDBs

		Return 0
	End Function

	''' <summary>
	''' Adds a new CimeraDB to set of CimeraDBs and saves to the XML file.
	''' </summary>
	''' <param name="rzNewDb">The DB to add. </param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function AddCimeraDb(rzNewDb As Common.CimeraDb, rzErr As Common.ErrorInfo) As Integer
		If mzDbs Is Nothing Then
			Throw New InvalidOperationException("CimeraDbConfigManager has not been loaded")
		End If

		' Edits go to a copy made by serialising mzDbs, so a failed save leaves the loaded set
		' unchanged.
		Dim lzDbs As New Common.CimeraDbCollection(mzDbs.SerializeObject())
		lzDbs.Add(rzNewDb)
		Return SaveDBConfig(lzDbs, rzErr)
	End Function

	''' <summary>
	''' Updates an existing CimeraDB with new information and saves to the XML file.
	''' </summary>
	''' <param name="rstrOriginalDbId">The ID of the DB to update </param>
	''' <param name="rzUpdatedDb">The updated DB</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function UpdateCimeraDb(rstrOriginalDbId As String, rzUpdatedDb As Common.CimeraDb, rzErr As Common.ErrorInfo) As Integer
		If mzDbs Is Nothing Then
			Throw New InvalidOperationException("CimeraDbConfigManager has not been loaded")
		End If

		Dim lzDbs As New Common.CimeraDbCollection(mzDbs.SerializeObject())
		' Removing by the original ID and then adding lets an update change the DB's ID.
		lzDbs.Remove(rstrOriginalDbId)
		lzDbs.Add(rzUpdatedDb)
		Return SaveDBConfig(lzDbs, rzErr)
	End Function

	''' <summary>
	''' Updates an existing CimeraDB with new information and saves to the XML file.
	''' </summary>
	''' <param name="rzUpdatedDb">The updated DB</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function UpdateCimeraDb(rzUpdatedDb As Common.CimeraDb, rzErr As Common.ErrorInfo) As Integer
		If mzDbs Is Nothing Then
			Throw New InvalidOperationException("CimeraDbConfigManager has not been loaded")
		End If

		Dim lzDbs As New Common.CimeraDbCollection(mzDbs.SerializeObject())
		' Keyed on the updated DB's own DBID, so this overload cannot change an ID.
		lzDbs.Remove(rzUpdatedDb.DBID)
		lzDbs.Add(rzUpdatedDb)
		Return SaveDBConfig(lzDbs, rzErr)
	End Function


	''' <summary>
	''' Deletes an existing CimeraDB and saves to the XML file.
	''' </summary>
	''' <param name="rstrDbId">The ID of the DB to delete </param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Public Function DeleteCimeraDb(rstrDbId As String, rzErr As Common.ErrorInfo) As Integer
		If mzDbs Is Nothing Then
			Throw New InvalidOperationException("CimeraDbConfigManager has not been loaded")
		End If

		Dim lzDbs As New Common.CimeraDbCollection(mzDbs.SerializeObject())
		lzDbs.Remove(rstrDbId)
		Return SaveDBConfig(lzDbs, rzErr)
	End Function

	''' <summary>
	''' Saves a collection of <see cref="CimeraDb"/> to the XML file. This is the way to update
	''' or delete <see cref="CimeraDb"/> in the configuration.
	''' </summary>
	''' <param name="rzCimeraDbs">The collection of <see cref="CimeraDb"/> to save.</param>
	''' <param name="rzErr">The <see cref="Common.ErrorInfo"/> object to record any errors in.</param>
	Private Function SaveDBConfig(rzCimeraDbs As Common.CimeraDbCollection, rzErr As Common.ErrorInfo) As Integer
		' The file is rebuilt from the collection alone; any other content in the existing
		' file is not kept.
		Dim lnewDoc As New XmlDocument()

		Dim lDbsElem As XmlElement = lnewDoc.CreateElement("Databases")
		Call lnewDoc.AppendChild(lDbsElem)
		For Each lzDb As Common.CimeraDb In rzCimeraDbs
			Call lDbsElem.AppendChild(lzDb.ToXML(lnewDoc))
		Next

		Try
			' mzDbs follows the file only after a successful save. Only access denial is
			' reported through rzErr; other save errors propagate.
			lnewDoc.Save(mstrConfigFilePath)
			mzDbs = rzCimeraDbs
		Catch ex As UnauthorizedAccessException
			Return rzErr.AddError(Common.CimeraError.CIM010(mstrConfigFilePath, ex))
		End Try

		Return 0
	End Function

	''' <summary>
	''' Provides access to the set of <see cref="CimeraDb"/>.
	''' </summary>
	''' <returns>Returns the collection of CimeraDBs.</returns>
	Public Function CimeraDbs() As Common.CimeraDbCollection
		' Nothing before LoadDBConfig. Callers get the same collection instance the manager
		' holds.
		Return mzDbs
	End Function


End Class
