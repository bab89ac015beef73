/*
 * Sends the object id of one external data source definition for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one external data source definition by its object id.
/// </summary>
[Serializable]
public class ServerRequest_DeleteExternalDataSource : ServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;

	#endregion


	public ServerRequest_DeleteExternalDataSource (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, matching ServerRequest_CreateExternalDataSource.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteExternalDataSource (SerializedObject rzSO)
	{
		// The id is the only slot, a plain string at position 0 read with no IsNull check, so the
		// constructor and SerializeObject must both keep it there.
		ObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ObjectID);
	}

	#endregion

}
}
