/*
 * Carries an updated user with its member privileges, building on the security cache object
 * request for the user and its exclusive-update access. The base form is nested first and the
 * privileges follow in slot 0. The deserializing constructor reads the privileges from there after
 * the base has rebuilt the user.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateUser : ServerRequest_UpdateSecurityCacheObject
{
	#region Properties and Member Variables

	public MemberPrivileges UpdatedUserPrivs;

	#endregion


	public ServerRequest_UpdateUser (User rzUpdatedUser, MemberPrivileges rzUpdatedUserPrivs) : base(rzUpdatedUser)
	{
		UpdatedUserPrivs = rzUpdatedUserPrivs;
	}

	#region Serialization

	public ServerRequest_UpdateUser (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateUser (SerializedObject rzSO) : base(rzSO.SerializedBaseClass)
	{
		UpdatedUserPrivs = new MemberPrivileges(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									base.SerializeObject(),
									UpdatedUserPrivs);
	}

	#endregion

}
}
