/*
 * Carries a CI object to be created and the created one back, both as nested objects in slots 0
 * and 1.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// CIToCreate is sent by the client; after the creation the server moves it to CICreated and
/// clears CIToCreate.
/// </summary>
[Serializable]
public class ServerRequest_CreateCI : ServerRequest
{
	#region Properties and Member Variables

	public CIObject CIToCreate;
	public CIObject CICreated;

	#endregion


	public ServerRequest_CreateCI (CIObject rzCIToCreate)
	{
		CIToCreate = rzCIToCreate;
	}

	/// <summary>
	/// SharedUpdate is the UpdateDB level, value 4.
	/// </summary>
	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_CreateCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateCI (SerializedObject rzSO)
	{
		// GetCIObject rebuilds a CIStem, CIVersion or NonVersionableCI from the stored class name;
		// any other class name, like an empty slot, leaves the field null.
		if (!rzSO.IsNull(0))
			CIToCreate = GetCIObject(rzSO.GetSO(0));
		if (!rzSO.IsNull(1))
			CICreated = GetCIObject(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CIToCreate,
									CICreated);
	}

	#endregion

}
}
