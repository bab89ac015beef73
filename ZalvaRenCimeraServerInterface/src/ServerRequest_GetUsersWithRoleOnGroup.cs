/*
 * Sends a group object id and gets back the users that have a role on that group. The id is slot 0
 * and the user collection is slot 1 of the SerializedObject that SerializeObject writes and the
 * reading constructor parses.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the users that have a role on one group.
/// </summary>
[Serializable]
public class ServerRequest_GetUsersWithRoleOnGroup : ServerRequest
{
	#region Properties and Member Variables

	public string GroupObjID;
	public UserCollection Users;

	#endregion


	public ServerRequest_GetUsersWithRoleOnGroup (string rstrGroupObjID)
	{
		GroupObjID = rstrGroupObjID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetUsersWithRoleOnGroup (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetUsersWithRoleOnGroup (SerializedObject rzSO)
	{
		GroupObjID = rzSO.GetString(0);
		// Users is not set by the public constructor, so slot 1 is null on the outgoing request
		// and is only parsed when present.
		if (!rzSO.IsNull(1))
			Users = new UserCollection(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									GroupObjID,
									Users);
	}

	#endregion

}
}
