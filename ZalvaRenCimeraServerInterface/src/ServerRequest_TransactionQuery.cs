/*
 * Sends a transaction log query and receives the matching activities. Query and Results are slots
 * 0 and 1 of its SerializedObject, and each is parsed only when its slot is present.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Runs a query on the transaction log; the server fills Results with the matching activities.
/// </summary>
[Serializable]
public class ServerRequest_TransactionQuery : QueryServerRequest
{
	#region Properties and Member Variables

	public TransactionLogQuery Query;
	/// <summary>
	/// Left null by the constructor. The database access level for this request comes from
	/// QueryServerRequest.
	/// </summary>
	public ActivityCollection Results;

	#endregion


	public ServerRequest_TransactionQuery (TransactionLogQuery rzQuery)
	{
		Query = rzQuery;
	}

	#region Serialization

	public ServerRequest_TransactionQuery (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_TransactionQuery (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
			Query = new TransactionLogQuery(rzSO.GetSO(0));
		if (!rzSO.IsNull(1))
			Results = new ActivityCollection(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									Query,
									Results);
	}

	#endregion

}
}
