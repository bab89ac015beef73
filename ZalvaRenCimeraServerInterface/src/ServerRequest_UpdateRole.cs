/*
 * Carries an updated role and adds nothing to the security cache object request it extends, so it
 * inherits that request's exclusive-update access. Serialization wraps the base form under this
 * type's name. Deserialization passes the nested base form to the base constructor.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateRole : ServerRequest_UpdateSecurityCacheObject
{
	public ServerRequest_UpdateRole (Role rzUpdatedRole) : base(rzUpdatedRole)
	{
	}

	#region Serialization

	public ServerRequest_UpdateRole (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateRole (SerializedObject rzSO) : base(rzSO.SerializedBaseClass)
	{
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									base.SerializeObject());
	}

	#endregion

}
}
