/*
 * Carries no input and returns every resource access profile in Profiles, which is the only slot
 * of its SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads every resource access profile.
/// </summary>
[Serializable]
public class ServerRequest_GetSecProfiles : ServerRequest
{
	#region Properties and Member Variables

	public ResourceAccessProfileCollection Profiles;

	#endregion


	public ServerRequest_GetSecProfiles ()
	{
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetSecProfiles (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetSecProfiles (SerializedObject rzSO)
	{
		// A null slot leaves Profiles null rather than an empty collection, which is also its
		// state on a newly built request.
		if (!rzSO.IsNull(0))
			Profiles = new ResourceAccessProfileCollection(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		// The first argument is the runtime class name, which ServerRequests looks up in this
		// namespace to rebuild the request, so renaming the class changes what it can find.
		return new SerializedObject(this.GetType().Name,
									null,
									Profiles);
	}

	#endregion

}
}
