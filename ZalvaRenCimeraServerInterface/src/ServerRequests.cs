using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// The batch of requests sent in one call; the servers process List in order and write their
/// results into the requests, which travel back. It is not itself a collection type, so WCF uses
/// GetObjectData rather than serializing it as a plain list.
/// </summary>
[Serializable]
public class ServerRequests : ISerializable, ICimeraSerializable
{
	#region Properties and Member Variables

	private List<ServerRequest> mzRequests = new List<ServerRequest>();

	public List<ServerRequest> List
	{
		get { return mzRequests; }
	}

	#endregion


	public ServerRequests ()
	{
	}

	public void Add (ServerRequest rzRequest)
	{
		mzRequests.Add(rzRequest);
	}

	#region Serialization

	public ServerRequests (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	/// <summary>
	/// Each request is rebuilt by its class name, which must name a request class of this namespace
	/// with a public SerializedObject constructor.
	/// </summary>
	public ServerRequests (SerializedObject rzSO)
	{
		for (int intIndex = 0; intIndex < rzSO.Count(); intIndex++)
		{
			SerializedObject zRequestSO = rzSO.GetSO(intIndex);
			Type zType = typeof(ServerRequests).Assembly.GetType(typeof(ServerRequests).Namespace + "." + zRequestSO.ClassName, true);
			mzRequests.Add((ServerRequest)Activator.CreateInstance(zType, new object[] { zRequestSO }));
		}
	}

	public void GetObjectData (SerializationInfo info, StreamingContext context)
	{
		info.AddValue("BASE", SerializeObject().ToString(), typeof(string));
	}

	public SerializedObject SerializeObject ()
	{
		SerializedObject so = new SerializedObject(this.GetType().Name, null);

		foreach (ServerRequest zRequest in mzRequests)
		{
			so.Add(zRequest);
		}

		return so;
	}

	#endregion

}
}
