using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Runs an item or item link query. The server resolves sub-queries inside Query, fills Results and
/// CIStems, and adds the results of each related query to its entry in RelatedQueryParametersCollection.
/// </summary>
[Serializable]
public class ServerRequest_Query : QueryServerRequest
{
	#region Properties and Member Variables

	public Query Query;
	public RelatedQueryParametersCollection RelatedQueryParametersCollection;
	public LiveObjects Results;
	public LiveObjects CIStems;

	#endregion


	public ServerRequest_Query (Query rzQuery, RelatedQueryParametersCollection rzRelatedQueryParametersCollection)
	{
		Query = rzQuery;
		RelatedQueryParametersCollection = rzRelatedQueryParametersCollection;
	}

	#region Serialization

	public ServerRequest_Query (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_Query (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
			Query = GetQuery(rzSO.GetSO(0));
		if (!rzSO.IsNull(1))
			RelatedQueryParametersCollection = new RelatedQueryParametersCollection(rzSO.GetSO(1));
		if (!rzSO.IsNull(2))
			Results = new LiveObjects(rzSO.GetSO(2));
		if (!rzSO.IsNull(3))
			CIStems = new LiveObjects(rzSO.GetSO(3));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									Query,
									RelatedQueryParametersCollection,
									Results,
									CIStems);
	}

	#endregion

}
}
