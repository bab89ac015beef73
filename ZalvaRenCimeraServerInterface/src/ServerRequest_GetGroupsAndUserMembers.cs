/*
 * Carries no input and returns a GroupMemberListCollection, which is the single value serialized
 * after the type name and null.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists every group with its user members.
/// </summary>
[Serializable]
public class ServerRequest_GetGroupsAndUserMembers : ServerRequest
{
	#region Properties and Member Variables

	public GroupMemberListCollection GroupsAndMembers;

	#endregion


	public ServerRequest_GetGroupsAndUserMembers ()
	{
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares ReadCache, like GetMembersUsingARole and GetMemberPrivileges.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetGroupsAndUserMembers (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetGroupsAndUserMembers (SerializedObject rzSO)
	{
		// An absent value at index 0 leaves GroupsAndMembers null.
		if (!rzSO.IsNull(0))
			GroupsAndMembers = new GroupMemberListCollection(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									GroupsAndMembers);
	}

	#endregion

}
}
