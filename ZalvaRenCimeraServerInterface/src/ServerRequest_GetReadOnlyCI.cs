/*
 * Carries a request to read one item for display: its id, the detail level, whether linked items
 * are wanted, two KeyLists that accompany the two linked-item flags, and CI and LinkedItems for
 * the reply. Values are written as positions 0 to 7, with the KeyLists interleaved between the
 * flags, and the positional constructor reads them back in that order, so inserting a field shifts
 * every later index.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one item for display. The client sets the id and what to read; the server fills CI and
/// LinkedItems and clears TYP_VLK_DisplayLinkedItemsTrue before the request travels back.
/// </summary>
[Serializable]
public class ServerRequest_GetReadOnlyCI : QueryServerRequest
{
	#region Properties and Member Variables

	public string ID;
	public ge_CIDetail RequiredDetail;
	public bool LinkedItemsRequired;
	public KeyList TYP_VLK_DisplayLinkedItemsTrue;
	public bool IgnoreLinkedItemsInFinalState;
	public KeyList TYP_VLK_IgnoreLinkedItemsInFinalState;
	public CIObject CI;
	public LiveObjects LinkedItems;

	#endregion


	public ServerRequest_GetReadOnlyCI (string rstrID, ge_CIDetail reRequiredDetail, bool rblnLinkedItemsRequired, KeyList rzTYP_VLK_DisplayLinkedItemsTrue, bool rblnIgnoreLinkedItemsInFinalState, KeyList rzTYP_VLK_IgnoreLinkedItemsInFinalState)
	{
		ID = rstrID;
		RequiredDetail = reRequiredDetail;
		LinkedItemsRequired = rblnLinkedItemsRequired;
		TYP_VLK_DisplayLinkedItemsTrue = rzTYP_VLK_DisplayLinkedItemsTrue;
		IgnoreLinkedItemsInFinalState = rblnIgnoreLinkedItemsInFinalState;
		TYP_VLK_IgnoreLinkedItemsInFinalState = rzTYP_VLK_IgnoreLinkedItemsInFinalState;
	}

	#region Serialization

	public ServerRequest_GetReadOnlyCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetReadOnlyCI (SerializedObject rzSO)
	{
		ID = rzSO.GetString(0);
		// The detail level and both flags return as text; ToInteger parses the detail number and
		// ToBoolean parses each flag, so "True" at index 2 gives true.
		RequiredDetail = (ge_CIDetail)Conversions.ToInteger(rzSO.GetString(1));
		LinkedItemsRequired = Conversions.ToBoolean(rzSO.GetString(2));
		// Each KeyList and result object is built only when its position is not null, so any of
		// the four may stay null.
		if (!rzSO.IsNull(3))
			TYP_VLK_DisplayLinkedItemsTrue = new KeyList(rzSO.GetSO(3));
		IgnoreLinkedItemsInFinalState = Conversions.ToBoolean(rzSO.GetString(4));
		if (!rzSO.IsNull(5))
			TYP_VLK_IgnoreLinkedItemsInFinalState = new KeyList(rzSO.GetSO(5));
		// CI is built through the inherited GetCIObject rather than a constructor.
		if (!rzSO.IsNull(6))
			CI = GetCIObject(rzSO.GetSO(6));
		if (!rzSO.IsNull(7))
			LinkedItems = new LiveObjects(rzSO.GetSO(7));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ID,
									RequiredDetail,
									LinkedItemsRequired,
									TYP_VLK_DisplayLinkedItemsTrue,
									IgnoreLinkedItemsInFinalState,
									TYP_VLK_IgnoreLinkedItemsInFinalState,
									CI,
									LinkedItems);
	}

	#endregion

}
}
