/*
 * Carries one group id and, for the reply, a MemberRolePairCollection, which travels as positions
 * 0 and 1 of a SerializedObject in the order SerializeObject writes them.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the members that have a role on one group, with their roles.
/// </summary>
[Serializable]
public class ServerRequest_GetMembersWithRoleOnGroup : ServerRequest
{
	#region Properties and Member Variables

	public string GroupID;
	public MemberRolePairCollection GroupRoles;

	#endregion


	public ServerRequest_GetMembersWithRoleOnGroup (string rstrGroupID)
	{
		GroupID = rstrGroupID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	/// <summary>
	/// Reads the single string stored under "BASE" and passes it, wrapped in a SerializedObject, to
	/// the positional constructor below.
	/// </summary>
	public ServerRequest_GetMembersWithRoleOnGroup (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetMembersWithRoleOnGroup (SerializedObject rzSO)
	{
		GroupID = rzSO.GetString(0);
		// An absent index 1 keeps GroupRoles null.
		if (!rzSO.IsNull(1))
			GroupRoles = new MemberRolePairCollection(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									GroupID,
									GroupRoles);
	}

	#endregion

}
}
