/*
 * Carries one member id and, for the reply, a GroupCollection; the pair travels as positions 0 and
 * 1 of a SerializedObject and is read back in the order SerializeObject writes it.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the groups on which one member has a role.
/// </summary>
[Serializable]
public class ServerRequest_GetGroupsMemberHasRoleOn : ServerRequest
{
	#region Properties and Member Variables

	public string MemberObjID;
	public GroupCollection Groups;

	#endregion


	public ServerRequest_GetGroupsMemberHasRoleOn (string rstrMemberObjID)
	{
		MemberObjID = rstrMemberObjID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares ReadCache, the same level as GetGroupsAndUserMembers.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	/// <summary>
	/// The serialization constructor takes everything from the string stored under "BASE".
	/// </summary>
	public ServerRequest_GetGroupsMemberHasRoleOn (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetGroupsMemberHasRoleOn (SerializedObject rzSO)
	{
		MemberObjID = rzSO.GetString(0);
		if (!rzSO.IsNull(1))
			Groups = new GroupCollection(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									MemberObjID,
									Groups);
	}

	#endregion

}
}
