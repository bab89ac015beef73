/*
 * Carries the object id of the user to enable, and converts it to and from a SerializedObject
 * whose only value after the type name and null is that id.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Enables one user by its object id.
/// </summary>
[Serializable]
public class ServerRequest_EnableUser : ServerRequest
{
	#region Properties and Member Variables

	public string UserObjectID;

	#endregion


	public ServerRequest_EnableUser (string rstrUserObjectID)
	{
		UserObjectID = rstrUserObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares ExclusiveUpdate rather than a shared or read level.
		return DBAccessLevel.ExclusiveUpdate;
	}

	#region Serialization

	public ServerRequest_EnableUser (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_EnableUser (SerializedObject rzSO)
	{
		// The id is read from index 0 without the IsNull check that object-valued fields get.
		UserObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									UserObjectID);
	}

	#endregion

}
}
