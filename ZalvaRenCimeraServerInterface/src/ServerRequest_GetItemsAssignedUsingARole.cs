/*
 * Carries one role id and, for the reply, a LiveObjects result set, packed as positions 0 and 1 of
 * a SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the items assigned to members whose only role in a group is the given role.
/// </summary>
[Serializable]
public class ServerRequest_GetItemsAssignedUsingARole : ServerRequest
{
	#region Properties and Member Variables

	public string RoleID;
	public LiveObjects LOResults;

	#endregion


	public ServerRequest_GetItemsAssignedUsingARole (string rstrRoleID)
	{
		RoleID = rstrRoleID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares ReadDB, whereas GetMembersUsingARole and GetMembersWithRoleOnGroup declare
		// ReadCache.
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_GetItemsAssignedUsingARole (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetItemsAssignedUsingARole (SerializedObject rzSO)
	{
		RoleID = rzSO.GetString(0);
		// LOResults is built only when index 1 holds a value, so a request serialized before
		// LOResults was set deserializes with it null.
		if (!rzSO.IsNull(1))
			LOResults = new LiveObjects(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									RoleID,
									LOResults);
	}

	#endregion

}
}
