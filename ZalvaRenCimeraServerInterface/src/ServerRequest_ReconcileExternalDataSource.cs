/*
 * Sends the object id of one external data source to be reconciled. The id is the only slot of its
 * SerializedObject, and the request carries no result back.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reconciles the items of one external data source with the data the source returns.
/// </summary>
[Serializable]
public class ServerRequest_ReconcileExternalDataSource : ServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;

	#endregion


	public ServerRequest_ReconcileExternalDataSource (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Reports SharedUpdate, as ServerRequest_UpdateSecProfile does, unlike the read and cache
		// levels that the reading requests report.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_ReconcileExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_ReconcileExternalDataSource (SerializedObject rzSO)
	{
		ObjectID = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ObjectID);
	}

	#endregion

}
}
