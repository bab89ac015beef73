/*
 * Carries one new cache object to the server as the nested object in slot 0.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new cache object (bucket, item type, life cycle, link, status, valid link, group, user
/// or role).
/// </summary>
[Serializable]
public class ServerRequest_CreateCacheObject : ServerRequest
{
	#region Properties and Member Variables

	public CacheObject NewCacheObject;

	#endregion


	public ServerRequest_CreateCacheObject (CacheObject rzNewCacheObject)
	{
		NewCacheObject = rzNewCacheObject;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// ExclusiveUpdate is the UpdateCache level, value 3; in a batch that also holds a
		// SharedUpdate request, the highest level is UpdateDB.
		return DBAccessLevel.ExclusiveUpdate;
	}

	#region Serialization

	public ServerRequest_CreateCacheObject (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateCacheObject (SerializedObject rzSO)
	{
		// GetCacheObject picks the class from the stored class name; a name it does not list, or
		// an empty slot, leaves NewCacheObject null.
		if (!rzSO.IsNull(0))
			NewCacheObject = GetCacheObject(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									NewCacheObject);
	}

	#endregion

}
}
