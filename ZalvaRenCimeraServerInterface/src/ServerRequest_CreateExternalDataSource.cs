/*
 * Carries one new external data source definition to the server as the nested object in slot 0.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new external data source definition.
/// </summary>
[Serializable]
public class ServerRequest_CreateExternalDataSource : ServerRequest
{
	#region Properties and Member Variables

	public ExternalDataSource ExternalDataSource;

	#endregion


	public ServerRequest_CreateExternalDataSource (ExternalDataSource rzExternalDataSource)
	{
		ExternalDataSource = rzExternalDataSource;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, value 4, above the cache levels ReadCache and
		// UpdateCache.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_CreateExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateExternalDataSource (SerializedObject rzSO)
	{
		// The definition is rebuilt by the ExternalDataSource constructor with no class-name
		// lookup; an empty slot leaves the field null.
		if (!rzSO.IsNull(0))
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
