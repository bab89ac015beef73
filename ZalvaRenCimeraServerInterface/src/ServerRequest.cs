using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Base of every request sent to the servers. A request travels as one string stored under "BASE"
/// and is rebuilt from it by its SerializedObject constructor, so the server's results go back in
/// the same object.
/// </summary>
[Serializable]
public abstract class ServerRequest : ISerializable, ICimeraSerializable
{
	/// <summary>
	/// Ordered: the update server takes the highest level of a batch to choose its locks. The last
	/// three names are aliases of the level whose lock fits them.
	/// </summary>
	public enum DBAccessLevel
	{
		None = 0,
		ReadCache = 1,
		ReadDB = 2,
		UpdateCache = 3,
		UpdateDB = 4,
		NAKUpdate = 5,

		// Cache object changes need the read-write data manager that keeps the pending cache
		// updates.
		ExclusiveUpdate = UpdateCache,
		SharedUpdate = UpdateDB,
		SharedUpdatePlusNAK = NAKUpdate
	}


	protected ServerRequest ()
	{
	}

	public abstract DBAccessLevel DBAccessRequired();

	#region Serialization

	public abstract SerializedObject SerializeObject ();

	public void GetObjectData (SerializationInfo info, StreamingContext context)
	{
		info.AddValue("BASE", SerializeObject().ToString(), typeof(string));
	}

	/// <summary>
	/// Picks the CI class by the class name stored in the nested object; an unknown name gives null.
	/// </summary>
	protected static CIObject GetCIObject (SerializedObject rzSO)
	{
		if (rzSO.ClassName == typeof(CIStem).Name)
			return new CIStem(rzSO);
		if (rzSO.ClassName == typeof(CIVersion).Name)
			return new CIVersion(rzSO);
		if (rzSO.ClassName == typeof(NonVersionableCI).Name)
			return new NonVersionableCI(rzSO);
		return null;
	}

	/// <summary>
	/// Picks the cache object class by the class name stored in the nested object; an unknown name
	/// gives null.
	/// </summary>
	protected static CacheObject GetCacheObject (SerializedObject rzSO)
	{
		if (rzSO.ClassName == typeof(Bucket).Name)
			return new Bucket(rzSO);
		if (rzSO.ClassName == typeof(ItemType).Name)
			return new ItemType(rzSO);
		if (rzSO.ClassName == typeof(LifeCycle).Name)
			return new LifeCycle(rzSO);
		if (rzSO.ClassName == typeof(Link).Name)
			return new Link(rzSO);
		if (rzSO.ClassName == typeof(Status).Name)
			return new Status(rzSO);
		if (rzSO.ClassName == typeof(ValidLink).Name)
			return new ValidLink(rzSO);
		if (rzSO.ClassName == typeof(Group).Name)
			return new Group(rzSO);
		if (rzSO.ClassName == typeof(User).Name)
			return new User(rzSO);
		if (rzSO.ClassName == typeof(Role).Name)
			return new Role(rzSO);
		return null;
	}

	/// <summary>
	/// Picks the query class by the class name stored in the nested object; an unknown name gives
	/// null.
	/// </summary>
	protected static Query GetQuery (SerializedObject rzSO)
	{
		if (rzSO.ClassName == typeof(CIQuery).Name)
			return new CIQuery(rzSO);
		if (rzSO.ClassName == typeof(CILinkQuery).Name)
			return new CILinkQuery(rzSO);
		return null;
	}

	#endregion

}
}
