/*
 * Carries one updated cache object to the server and requires exclusive-update database access.
 * The object is serialized nested in slot 0. On deserialization, its stored class name selects
 * which of the nine KnownType cache types to construct.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using Microsoft.VisualBasic;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
[KnownType(typeof(Bucket))]
[KnownType(typeof(ItemType))]
[KnownType(typeof(LifeCycle))]
[KnownType(typeof(Link))]
[KnownType(typeof(Status))]
[KnownType(typeof(ValidLink))]
[KnownType(typeof(Group))]
[KnownType(typeof(User))]
[KnownType(typeof(Role))]
public class ServerRequest_UpdateCacheObject : ServerRequest
{
	#region Properties and Member Variables

	/// <summary>
	/// May be any of the nine listed cache types; its runtime class name is what the deserializing
	/// constructor later matches on.
	/// </summary>
	public CacheObject UpdatedCacheObject;

	#endregion


	public ServerRequest_UpdateCacheObject (CacheObject rzUpdatedCacheObject)
	{
		UpdatedCacheObject = rzUpdatedCacheObject;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ExclusiveUpdate;
	}


	#region Serialization

	public ServerRequest_UpdateCacheObject (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateCacheObject (SerializedObject rzSO)
	{
		// Slot 0 is read with no null check, so the object must have been set when the request was
		// serialized.
		SerializedObject zCacheObjSO = rzSO.GetSO(0);

		string strClassName = zCacheObjSO.ClassName;

		// A class name that matches none of the nine leaves UpdatedCacheObject null.
		if (strClassName == typeof(Bucket).Name)
		{
			UpdatedCacheObject = new Bucket(zCacheObjSO);
		}
		else if (strClassName == typeof(ItemType).Name)
		{
			UpdatedCacheObject = new ItemType(zCacheObjSO);
		}
		else if (strClassName == typeof(LifeCycle).Name)
		{
			UpdatedCacheObject = new LifeCycle(zCacheObjSO);
		}
		else if (strClassName == typeof(Link).Name)
		{
			UpdatedCacheObject = new Link(zCacheObjSO);
		}
		else if (strClassName == typeof(Status).Name)
		{
			UpdatedCacheObject = new Status(zCacheObjSO);
		}
		else if (strClassName == typeof(ValidLink).Name)
		{
			UpdatedCacheObject = new ValidLink(zCacheObjSO);
		}
		else if (strClassName == typeof(Group).Name)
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
		return new SerializedObject(
						this.GetType().Name,
						null,
						UpdatedCacheObject);
	}

	#endregion

}
}
