/*
 * Asks for one resource access profile by id. ProfileID goes out and Profile comes back, held as
 * slots 0 and 1 of the SerializedObject that both serialization constructors rebuild from.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one resource access profile by its object id.
/// </summary>
[Serializable]
public class ServerRequest_GetSecProfile : ServerRequest
{
	#region Properties and Member Variables

	public string ProfileID;
	public ResourceAccessProfile Profile;

	#endregion


	public ServerRequest_GetSecProfile (string rstrProfileID)
	{
		ProfileID = rstrProfileID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetSecProfile (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetSecProfile (SerializedObject rzSO)
	{
		ProfileID = rzSO.GetString(0);
		// Profile is null on a request built from an id alone, so slot 1 is checked before a
		// ResourceAccessProfile is built from it.
		if (!rzSO.IsNull(1))
			Profile = new ResourceAccessProfile(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ProfileID,
									Profile);
	}

	#endregion

}
}
