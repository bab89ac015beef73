/*
 * Carries an extract-database maintenance order: an action, a table prefix and a description, plus
 * LogData and ExtractDBSchema for the reply. The SerializedObject constructor reads the five
 * values by position in the order SerializeObject writes them, so the two must change together.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Maintains the extract database: the client chooses the action and the table prefix; the server
/// fills LogData and, for the two schema actions, ExtractDBSchema with the schema's XML.
/// </summary>
[Serializable]
public class ServerRequest_ExtractDatabaseMaintenance : ServerRequest
{
	/// <summary>
	/// Values run from 0 to 4 in declared order, and that number is what is serialized, so
	/// reordering or inserting members changes what a serialized request means.
	/// </summary>
	public enum eExtractDataBaseAction
	{
		DropAllTables,
		CreateExtractDataBase,
		UpdateExtractDataBase,
		GetActualExtractDatabase,
		GetMasterTemplateDatabase
	}

	#region Properties and Member Variables

	public eExtractDataBaseAction eExtractDBAction;
	public string TablePrefix;
	public string TextDescription;
	public string LogData;
	public string ExtractDBSchema;

	#endregion


	public ServerRequest_ExtractDatabaseMaintenance (eExtractDataBaseAction reeExtractDBAction, string rstrTablePrefix, string rstrTextDescription)
	{
		eExtractDBAction = reeExtractDBAction;
		TablePrefix = rstrTablePrefix;
		TextDescription = rstrTextDescription;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_ExtractDatabaseMaintenance (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_ExtractDatabaseMaintenance (SerializedObject rzSO)
	{
		// The action comes back as text, which the VB ToInteger parses before the cast; for
		// example "2" gives UpdateExtractDataBase. A C# enum cast keeps a number outside 0 to 4 as
		// it is.
		eExtractDBAction = (eExtractDataBaseAction)Conversions.ToInteger(rzSO.GetString(0));
		TablePrefix = rzSO.GetString(1);
		TextDescription = rzSO.GetString(2);
		LogData = rzSO.GetString(3);
		ExtractDBSchema = rzSO.GetString(4);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									eExtractDBAction,
									TablePrefix,
									TextDescription,
									LogData,
									ExtractDBSchema);
	}

	#endregion

}
}
