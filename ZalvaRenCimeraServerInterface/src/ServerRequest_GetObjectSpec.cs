/*
 * Carries one item id and, for the reply, its ObjectSpec, as positions 0 and 1 of a
 * SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads the object spec of one item by its object id.
/// </summary>
[Serializable]
public class ServerRequest_GetObjectSpec : QueryServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;
	public ObjectSpec ObjectSpec;

	#endregion


	/// <summary>
	/// Only the id is set; with no DBAccessRequired override, the level comes from
	/// QueryServerRequest.
	/// </summary>
	public ServerRequest_GetObjectSpec (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	#region Serialization

	public ServerRequest_GetObjectSpec (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetObjectSpec (SerializedObject rzSO)
	{
		ObjectID = rzSO.GetString(0);
		// A null at index 1 leaves ObjectSpec null.
		if (!rzSO.IsNull(1))
			ObjectSpec = new ObjectSpec(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ObjectID,
									ObjectSpec);
	}

	#endregion

}
}
