/*
 * Carries one item id and, for the reply, a KeyList of valid link keys, written and read as
 * positions 0 and 1 of a SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the valid link keys used by the links of one item.
/// </summary>
[Serializable]
public class ServerRequest_GetCILinkValidLinkKeys : QueryServerRequest
{
	#region Properties and Member Variables

	public string CIObjID;
	public KeyList ValidLinkKeys;

	#endregion


	public ServerRequest_GetCILinkValidLinkKeys (string rstrCIObjID)
	{
		CIObjID = rstrCIObjID;
	}

	#region Serialization

	/// <summary>
	/// All state comes from the single string stored under "BASE".
	/// </summary>
	public ServerRequest_GetCILinkValidLinkKeys (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetCILinkValidLinkKeys (SerializedObject rzSO)
	{
		CIObjID = rzSO.GetString(0);
		// A null at index 1 leaves ValidLinkKeys null rather than an empty KeyList.
		if (!rzSO.IsNull(1))
			ValidLinkKeys = new KeyList(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CIObjID,
									ValidLinkKeys);
	}

	#endregion

}
}
