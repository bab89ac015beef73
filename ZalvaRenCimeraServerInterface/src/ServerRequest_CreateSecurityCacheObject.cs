using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new user, group or role, with the group memberships of a new user or group. A new user's
/// initial password travels encrypted with the session key, as in ServerRequest_SetPassword.
/// </summary>
[Serializable]
public class ServerRequest_CreateSecurityCacheObject : ServerRequest
{
	#region Properties and Member Variables

	public CacheObject NewCacheObject;
	public MemberPrivileges NewMemberPrivileges;
	private string mstrEncryptedInitialPassword;

	#endregion


	public ServerRequest_CreateSecurityCacheObject (CacheObject rzNewCacheObject, MemberPrivileges rzNewMemberPrivileges, string rstrInitialPassword, string rstrSessionKey)
	{
		NewCacheObject = rzNewCacheObject;
		NewMemberPrivileges = rzNewMemberPrivileges;
		mstrEncryptedInitialPassword = SecurityServices.Encrypt(rstrInitialPassword, rstrSessionKey);
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ExclusiveUpdate;
	}


	/// <summary>
	/// The session key must match the one used to encrypt.
	/// </summary>
	public string GetDecryptedInitialPassword (string rstrSessionKey)
	{
		return SecurityServices.Decrypt(mstrEncryptedInitialPassword, rstrSessionKey);
	}

	#region Serialization

	public ServerRequest_CreateSecurityCacheObject (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateSecurityCacheObject (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
			NewCacheObject = GetCacheObject(rzSO.GetSO(0));
		if (!rzSO.IsNull(1))
			NewMemberPrivileges = new MemberPrivileges(rzSO.GetSO(1));
		mstrEncryptedInitialPassword = rzSO.GetString(2);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									NewCacheObject,
									NewMemberPrivileges,
									mstrEncryptedInitialPassword);
	}

	#endregion

}
}
