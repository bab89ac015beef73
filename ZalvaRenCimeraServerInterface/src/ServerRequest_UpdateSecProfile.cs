/*
 * Sends one changed resource access profile to the server. UpdatedProfile is the only slot of its
 * SerializedObject, and the request reports SharedUpdate access.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a changed resource access profile.
/// </summary>
[Serializable]
public class ServerRequest_UpdateSecProfile : ServerRequest
{
	#region Properties and Member Variables

	public ResourceAccessProfile UpdatedProfile;

	#endregion


	public ServerRequest_UpdateSecProfile (ResourceAccessProfile rzUpdatedProfile)
	{
		UpdatedProfile = rzUpdatedProfile;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_UpdateSecProfile (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateSecProfile (SerializedObject rzSO)
	{
		// A null profile is serialized as a null slot, and on read that leaves UpdatedProfile null
		// instead of building an empty profile.
		if (!rzSO.IsNull(0))
			UpdatedProfile = new ResourceAccessProfile(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									UpdatedProfile);
	}

	#endregion

}
}
