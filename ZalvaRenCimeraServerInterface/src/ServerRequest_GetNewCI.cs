using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Asks for a blank item of one item type in one bucket; the server fills NewCI.
/// </summary>
[Serializable]
public class ServerRequest_GetNewCI : ServerRequest
{
	#region Properties and Member Variables

	public string TypeObjID;
	public string BucketObjID;
	public CIObject NewCI;

	#endregion


	public ServerRequest_GetNewCI (string rstrTypeObjID, string rstrBucketObjID)
	{
		TypeObjID = rstrTypeObjID;
		BucketObjID = rstrBucketObjID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The template is built from the cache only.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetNewCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetNewCI (SerializedObject rzSO)
	{
		TypeObjID = rzSO.GetString(0);
		BucketObjID = rzSO.GetString(1);
		if (!rzSO.IsNull(2))
			NewCI = GetCIObject(rzSO.GetSO(2));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									TypeObjID,
									BucketObjID,
									NewCI);
	}

	#endregion

}
}
