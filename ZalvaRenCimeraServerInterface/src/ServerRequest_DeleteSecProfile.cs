/*
 * Sends the object id of one resource access profile for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one resource access profile by its object id.
/// </summary>
[Serializable]
public class ServerRequest_DeleteSecProfile : ServerRequest
{
	#region Properties and Member Variables

	public string ProfileObjectID;

	#endregion


	public ServerRequest_DeleteSecProfile (string rstrProfileObjectID)
	{
		ProfileObjectID = rstrProfileObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate, the UpdateDB level, as for profile creation, not the ExclusiveUpdate of
		// user, group and role requests.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteSecProfile (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteSecProfile (SerializedObject rzSO)
	{
		// The id is a plain string in slot 0, read back with no IsNull check.
		ProfileObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ProfileObjectID);
	}

	#endregion

}
}
