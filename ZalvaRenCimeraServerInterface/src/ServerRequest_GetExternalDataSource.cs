/*
 * Carries one external data source id and, for the reply, the ExternalDataSource, packed as
 * positions 0 and 1 of a SerializedObject and unpacked in the same order.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one external data source definition by its object id.
/// </summary>
[Serializable]
public class ServerRequest_GetExternalDataSource : QueryServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;
	public ExternalDataSource ExternalDataSource;

	#endregion


	/// <summary>
	/// There is no DBAccessRequired override, so the inherited one from QueryServerRequest applies.
	/// </summary>
	public ServerRequest_GetExternalDataSource (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	#region Serialization

	public ServerRequest_GetExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetExternalDataSource (SerializedObject rzSO)
	{
		ObjectID = rzSO.GetString(0);
		// Only the object-valued position is null-checked; the id string is read as it is.
		if (!rzSO.IsNull(1))
			ExternalDataSource = new ExternalDataSource(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ObjectID,
									ExternalDataSource);
	}

	#endregion

}
}
