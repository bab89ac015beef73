/*
 * Carries a request to read one item for editing: the item id, the detail level, whether linked
 * items are wanted and whether those in a final state are ignored, plus CI and LinkedItems for the
 * reply. Values are written and read as positions 0 to 5, so SerializeObject and the positional
 * constructor must list them in the same order.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one item for editing. The client sets the id and what to read; the server fills CI and
/// LinkedItems.
/// </summary>
[Serializable]
public class ServerRequest_GetCIForUpdate : ServerRequest
{
	#region Properties and Member Variables

	public string CIObjectID;
	public ge_CIDetail RequiredDetail;
	public bool LinkedItemsRequired;
	public bool IgnoreLinkedItemsInFinalState;
	public CIObject CI;
	public LiveObjects LinkedItems;

	#endregion


	public ServerRequest_GetCIForUpdate (string rstrCIObjectID, ge_CIDetail reRequiredDetail, bool rblnLinkedItemsRequired, bool rblnIgnoreLinkedItemsInFinalState)
	{
		CIObjectID = rstrCIObjectID;
		RequiredDetail = reRequiredDetail;
		LinkedItemsRequired = rblnLinkedItemsRequired;
		IgnoreLinkedItemsInFinalState = rblnIgnoreLinkedItemsInFinalState;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_GetCIForUpdate (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetCIForUpdate (SerializedObject rzSO)
	{
		CIObjectID = rzSO.GetString(0);
		// The enum and both flags come back as text; ToInteger parses the detail number and
		// ToBoolean parses each flag, so "True" gives true.
		RequiredDetail = (ge_CIDetail)Conversions.ToInteger(rzSO.GetString(1));
		LinkedItemsRequired = Conversions.ToBoolean(rzSO.GetString(2));
		IgnoreLinkedItemsInFinalState = Conversions.ToBoolean(rzSO.GetString(3));
		// CI is built through the inherited GetCIObject, not a constructor, and stays null when
		// index 4 is null, as LinkedItems does for index 5.
		if (!rzSO.IsNull(4))
			CI = GetCIObject(rzSO.GetSO(4));
		if (!rzSO.IsNull(5))
			LinkedItems = new LiveObjects(rzSO.GetSO(5));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CIObjectID,
									RequiredDetail,
									LinkedItemsRequired,
									IgnoreLinkedItemsInFinalState,
									CI,
									LinkedItems);
	}

	#endregion

}
}
