/*
 * Carries no input, only an ExternalDataSourceCollection for the reply, which travels as the
 * single value after the type name and null.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads every external data source definition into ExternalDataSources.
/// </summary>
[Serializable]
public class ServerRequest_GetExternalDataSources : QueryServerRequest
{
	#region Properties and Member Variables

	public ExternalDataSourceCollection ExternalDataSources;

	#endregion


	/// <summary>
	/// A fresh request has ExternalDataSources null.
	/// </summary>
	public ServerRequest_GetExternalDataSources ()
	{
	}

	#region Serialization

	public ServerRequest_GetExternalDataSources (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetExternalDataSources (SerializedObject rzSO)
	{
		// A null at index 0 keeps the collection null, so readers must tell an unfilled result
		// from an empty collection.
		if (!rzSO.IsNull(0))
			ExternalDataSources = new ExternalDataSourceCollection(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ExternalDataSources);
	}

	#endregion

}
}
