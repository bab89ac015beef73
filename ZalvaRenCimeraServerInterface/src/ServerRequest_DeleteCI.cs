/*
 * Sends the object id of one item or version for the server to delete.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Deletes one item or version; deleting an item also deletes its versions.
/// </summary>
[Serializable]
public class ServerRequest_DeleteCI : ServerRequest
{
	#region Properties and Member Variables

	public string CIObjectID;

	#endregion


	public ServerRequest_DeleteCI (string rstrCIObjectID)
	{
		CIObjectID = rstrCIObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, above the ExclusiveUpdate that cache object deletes
		// ask for.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_DeleteCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_DeleteCI (SerializedObject rzSO)
	{
		// The id is a plain string in slot 0, so it is read without the IsNull check used for
		// nested objects.
		CIObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CIObjectID);
	}

	#endregion

}
}
