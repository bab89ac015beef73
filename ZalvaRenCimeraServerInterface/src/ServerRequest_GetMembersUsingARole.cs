/*
 * Carries one role id and, for the reply, a MemberGroupPairCollection; SerializeObject writes them
 * as positions 0 and 1, and the SerializedObject constructor reads them back in that order.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the members, with their groups, that hold one role.
/// </summary>
[Serializable]
public class ServerRequest_GetMembersUsingARole : ServerRequest
{
	#region Properties and Member Variables

	public string RoleID;
	public MemberGroupPairCollection MembersUsingRole;

	#endregion


	public ServerRequest_GetMembersUsingARole (string rstrRoleID)
	{
		RoleID = rstrRoleID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares ReadCache, whereas GetItemsAssignedUsingARole, which is also keyed by a role
		// id, declares ReadDB.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetMembersUsingARole (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetMembersUsingARole (SerializedObject rzSO)
	{
		RoleID = rzSO.GetString(0);
		// A null at index 1 leaves MembersUsingRole null.
		if (!rzSO.IsNull(1))
			MembersUsingRole = new MemberGroupPairCollection(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									RoleID,
									MembersUsingRole);
	}

	#endregion

}
}
