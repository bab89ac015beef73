/*
 * Carries one item link id and, for the reply, the CILink itself; the two travel as positions 0
 * and 1 of a SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one item link by its object id; the server fills CILink.
/// </summary>
[Serializable]
public class ServerRequest_GetCILink : QueryServerRequest
{
	#region Properties and Member Variables

	public string CILinkObjID;
	public CILink CILink;

	#endregion


	public ServerRequest_GetCILink (string rstrCILinkObjID)
	{
		CILinkObjID = rstrCILinkObjID;
	}

	#region Serialization

	/// <summary>
	/// The whole state arrives as one string under the key "BASE", which is wrapped in a
	/// SerializedObject and handed to the positional constructor.
	/// </summary>
	public ServerRequest_GetCILink (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetCILink (SerializedObject rzSO)
	{
		CILinkObjID = rzSO.GetString(0);
		if (!rzSO.IsNull(1))
			CILink = new CILink(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CILinkObjID,
									CILink);
	}

	#endregion

}
}
