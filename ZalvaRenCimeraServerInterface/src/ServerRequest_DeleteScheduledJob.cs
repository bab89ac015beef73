/*
 * Sends the object id of one scheduled job for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one scheduled job by its object id.
/// </summary>
[Serializable]
public class ServerRequest_DeleteScheduledJob : ServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;

	#endregion


	public ServerRequest_DeleteScheduledJob (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, matching ServerRequest_CreateScheduledJob.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteScheduledJob (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteScheduledJob (SerializedObject rzSO)
	{
		// The id is a plain string in slot 0, read back with no IsNull check, unlike the nested
		// job of the create request.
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
