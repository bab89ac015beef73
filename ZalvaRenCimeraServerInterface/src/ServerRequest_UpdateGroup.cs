/*
 * Carries an updated group together with its member privileges. It reuses the security cache
 * object request for the group, including its exclusive-update access. Serialization nests the
 * base form first and adds the privileges in slot 0. Deserialization passes the nested base form
 * up and rebuilds the privileges from that slot.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateGroup : ServerRequest_UpdateSecurityCacheObject
{
	#region Properties and Member Variables

	public MemberPrivileges UpdatedGroupPrivs;

	#endregion


	public ServerRequest_UpdateGroup (Group rzUpdatedGroup, MemberPrivileges rzUpdatedGroupPrivs) : base(rzUpdatedGroup)
	{
		UpdatedGroupPrivs = rzUpdatedGroupPrivs;
	}

	#region Serialization

	public ServerRequest_UpdateGroup (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateGroup (SerializedObject rzSO) : base(rzSO.SerializedBaseClass)
	{
		UpdatedGroupPrivs = new MemberPrivileges(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									base.SerializeObject(),
									UpdatedGroupPrivs);
	}

	#endregion

}
}
