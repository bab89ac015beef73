/*
 * Sends a query string, a start position, a page size and the read-permitted buckets and item
 * types, and receives one IndexQueryPage in Results. The five fields form slots 0 to 4 of its
 * SerializedObject. The two integers are read with GetInt, and the reference fields are read only
 * when their slot is not null. Its database access level is inherited from QueryServerRequest.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Runs a full-text query on the index and returns one page of results, starting at
/// ResultStartPoint; items the user may not read are counted but not returned.
/// </summary>
[Serializable]
public class ServerRequest_IndexQuery : QueryServerRequest
{
	#region Properties and Member Variables

	public string QueryString;
	public int ResultStartPoint;
	public int ResultsRequired;
	/// <summary>
	/// Sent with the query so that the server can tell which items the user may read; like Results,
	/// it is null-checked on read.
	/// </summary>
	public ReadPermittedBucketsAndItemTypes ReadPermittedBucketsAndItemTypes;
	public IndexQueryPage Results;

	#endregion


	public ServerRequest_IndexQuery (string rstrQueryString, int rintResultStartPoint, int rintResultsRequired, ReadPermittedBucketsAndItemTypes rzReadPermittedBucketsAndItemTypes)
	{
		QueryString = rstrQueryString;
		ResultStartPoint = rintResultStartPoint;
		ResultsRequired = rintResultsRequired;
		ReadPermittedBucketsAndItemTypes = rzReadPermittedBucketsAndItemTypes;
	}

	#region Serialization

	public ServerRequest_IndexQuery (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_IndexQuery (SerializedObject rzSO)
	{
		QueryString = rzSO.GetString(0);
		ResultStartPoint = rzSO.GetInt(1);
		ResultsRequired = rzSO.GetInt(2);
		if (!rzSO.IsNull(3))
			ReadPermittedBucketsAndItemTypes = new ReadPermittedBucketsAndItemTypes(rzSO.GetSO(3));
		if (!rzSO.IsNull(4))
			Results = new IndexQueryPage(rzSO.GetSO(4));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									QueryString,
									ResultStartPoint,
									ResultsRequired,
									ReadPermittedBucketsAndItemTypes,
									Results);
	}

	#endregion

}
}
