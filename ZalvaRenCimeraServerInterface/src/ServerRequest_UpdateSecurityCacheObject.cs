/*
 * Base for requests that update a security cache object, which holds a group, user or role and
 * requires exclusive-update database access. Subclasses nest this class's serialized form inside
 * their own. They pass it back to the protected SerializedObject constructor, which picks the
 * concrete type from the stored class name.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
[KnownType(typeof(Role))]
[KnownType(typeof(User))]
[KnownType(typeof(Group))]
public abstract class ServerRequest_UpdateSecurityCacheObject : ServerRequest
{
	#region Properties and Member Variables

	public CacheObject UpdatedCacheObject;

	#endregion


	public ServerRequest_UpdateSecurityCacheObject (CacheObject rzUpdatedCacheObject)
	{
		UpdatedCacheObject = rzUpdatedCacheObject;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ExclusiveUpdate;
	}

	#region Serialization

	public ServerRequest_UpdateSecurityCacheObject (SerializationInfo info, StreamingContext context)
	{
	}

	protected ServerRequest_UpdateSecurityCacheObject (SerializedObject rzSO)
	{
		SerializedObject zCacheObjSO = rzSO.GetSO(0);

		string strClassName = zCacheObjSO.ClassName;

		if (strClassName == typeof(Group).Name)
		{
			UpdatedCacheObject = new Group(zCacheObjSO);
		}
		else if (strClassName == typeof(User).Name)
		{
			UpdatedCacheObject = new User(zCacheObjSO);
		}
		else if (strClassName == typeof(Role).Name)
		{
			UpdatedCacheObject = new Role(zCacheObjSO);
		}
	}

	public override SerializedObject SerializeObject ()
	{
		// Uses a fixed class name instead of GetType, so the nested base form carries this name no
		// matter which subclass wrote it.
		return new SerializedObject(
						"ServerRequest_UpdateSecurityCacheObject",
						null,
						UpdatedCacheObject);
	}

	#endregion

}
}
