/*
 * Carries one user or group id and, for the reply, its MemberPrivileges, serialized as positions 0
 * and 1 and read back in the same order.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads the group memberships of one user or group.
/// </summary>
[Serializable]
public class ServerRequest_GetMemberPrivileges : ServerRequest
{
	#region Properties and Member Variables

	/// <summary>
	/// Any member id; nothing here checks what kind it is.
	/// </summary>
	public string UserObjID;
	public MemberPrivileges MemberPrivileges;

	#endregion


	public ServerRequest_GetMemberPrivileges (string rstrUserObjID)
	{
		UserObjID = rstrUserObjID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetMemberPrivileges (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetMemberPrivileges (SerializedObject rzSO)
	{
		UserObjID = rzSO.GetString(0);
		// MemberPrivileges is rebuilt from its own nested SerializedObject only when index 1 is
		// not null.
		if (!rzSO.IsNull(1))
			MemberPrivileges = new MemberPrivileges(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									UserObjID,
									MemberPrivileges);
	}

	#endregion

}
}
