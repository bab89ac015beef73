/*
 * Sends the object id of one user, group or role for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one user, group or role by its object id, with its memberships.
/// </summary>
[Serializable]
public class ServerRequest_DeleteSecurityCacheObject : ServerRequest
{
	#region Properties and Member Variables

	public string CacheObjectID;

	#endregion


	public ServerRequest_DeleteSecurityCacheObject (string rstrCacheObjectID)
	{
		CacheObjectID = rstrCacheObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// ExclusiveUpdate is the UpdateCache level, as for ServerRequest_CreateSecurityCacheObject
		// and ServerRequest_DisableUser, not the SharedUpdate of profile requests.
		return DBAccessLevel.ExclusiveUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteSecurityCacheObject (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteSecurityCacheObject (SerializedObject rzSO)
	{
		// The id is a plain string in slot 0, read back with no IsNull check; SerializeObject
		// writes nothing else.
		CacheObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CacheObjectID);
	}

	#endregion

}
}
