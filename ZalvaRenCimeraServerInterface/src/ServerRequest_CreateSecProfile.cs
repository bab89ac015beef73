/*
 * Carries one new resource access profile to the server as the nested object in slot 0.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new resource access profile.
/// </summary>
[Serializable]
public class ServerRequest_CreateSecProfile : ServerRequest
{
	#region Properties and Member Variables

	public ResourceAccessProfile NewProfile;

	#endregion


	public ServerRequest_CreateSecProfile (ResourceAccessProfile rzNewProfile)
	{
		NewProfile = rzNewProfile;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, matching ServerRequest_DeleteSecProfile, while user,
		// group and role requests use ExclusiveUpdate.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_CreateSecProfile (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateSecProfile (SerializedObject rzSO)
	{
		// The profile is rebuilt by the ResourceAccessProfile constructor; an empty slot leaves
		// NewProfile null.
		if (!rzSO.IsNull(0))
			NewProfile = new ResourceAccessProfile(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									NewProfile);
	}

	#endregion

}
}
