/*
 * Carries an external data source definition to save, exposes it as the updated object through
 * IServerRequestUpdate, and requests shared-update database access. The definition is serialized
 * nested in slot 0. It is rebuilt from there with the ExternalDataSource constructor.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateExternalDataSource : ServerRequest, IServerRequestUpdate
{
	#region Properties and Member Variables

	public ExternalDataSource ExternalDataSource;

	#endregion


	public ServerRequest_UpdateExternalDataSource (ExternalDataSource rzDataSource)
	{
		ExternalDataSource = rzDataSource;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	/// <summary>
	/// Returns the same instance held in the request, so the object that was sent is the one
	/// reported as updated.
	/// </summary>
	CimeraObject IServerRequestUpdate.UpdatedObject
	{
		get { return ExternalDataSource; }
	}

	public ServerRequest_UpdateExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateExternalDataSource (SerializedObject rzSO)
	{
		ExternalDataSource = new ExternalDataSource(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ExternalDataSource);
	}

	#endregion

}
}
