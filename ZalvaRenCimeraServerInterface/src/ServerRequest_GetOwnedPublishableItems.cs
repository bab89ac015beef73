/*
 * Carries publishable item type flags and a KeyList of owner ids, plus a PublishableItemCollection
 * for the reply, written and read as positions 0 to 2 of a SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the publishable items of the given types owned by any of the given owners.
/// </summary>
[Serializable]
public class ServerRequest_GetOwnedPublishableItems : QueryServerRequest
{
	#region Properties and Member Variables

	public PublishableItemTypeFlags Types;
	public KeyList OwnerIds;
	public PublishableItemCollection PublishableItems;

	#endregion


	public ServerRequest_GetOwnedPublishableItems (PublishableItemTypeFlags reTypes, KeyList rzOwnerIds)
	{
		Types = reTypes;
		OwnerIds = rzOwnerIds;
	}

	#region Serialization

	public ServerRequest_GetOwnedPublishableItems (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetOwnedPublishableItems (SerializedObject rzSO)
	{
		// The flag value comes back as text; the VB ToInteger parses it and the cast keeps every
		// bit of that number, so a combined value stays combined.
		Types = (PublishableItemTypeFlags)Conversions.ToInteger(rzSO.GetString(0));
		// A null owner list stays null; nothing here turns it into an empty list.
		if (!rzSO.IsNull(1))
			OwnerIds = new KeyList(rzSO.GetSO(1));
		if (!rzSO.IsNull(2))
			PublishableItems = new PublishableItemCollection(rzSO.GetSO(2));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									Types,
									OwnerIds,
									PublishableItems);
	}

	#endregion

}
}
