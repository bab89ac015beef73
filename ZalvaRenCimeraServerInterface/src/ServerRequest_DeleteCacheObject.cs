/*
 * Sends the object id of one cache object for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one cache object by its object id.
/// </summary>
[Serializable]
public class ServerRequest_DeleteCacheObject : ServerRequest
{
	#region Properties and Member Variables

	public string CacheObjectID;

	#endregion


	public ServerRequest_DeleteCacheObject (string rstrCacheObjectID)
	{
		CacheObjectID = rstrCacheObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// ExclusiveUpdate is the UpdateCache level, value 3, so a batch mixing this with a CI
		// delete runs at UpdateDB, value 4.
		return DBAccessLevel.ExclusiveUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteCacheObject (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteCacheObject (SerializedObject rzSO)
	{
		// The id travels as a plain string in slot 0 and is read back with no IsNull check.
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
