/*
 * Sends item type flags, a user object id and a list of group keys, and receives the visible
 * publishable items in PublishableItems. The four fields are slots 0 to 3 of its SerializedObject,
 * in the order they are declared. It declares no database access level and inherits the one from
 * QueryServerRequest.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the publishable items of the given types that a user, or any of the given groups, may see.
/// </summary>
[Serializable]
public class ServerRequest_GetVisiblePublishableItems : QueryServerRequest
{
	#region Properties and Member Variables

	public PublishableItemTypeFlags Types;
	public string UserObjId;
	public KeyList GroupIds;
	public PublishableItemCollection PublishableItems;

	#endregion


	public ServerRequest_GetVisiblePublishableItems (PublishableItemTypeFlags reTypes, string rstrUserObjId, KeyList rzGroupIds)
	{
		Types = reTypes;
		UserObjId = rstrUserObjId;
		GroupIds = rzGroupIds;
	}

	#region Serialization

	public ServerRequest_GetVisiblePublishableItems (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetVisiblePublishableItems (SerializedObject rzSO)
	{
		// Types is a flags enum written as its integer value, so combined flags round-trip as a
		// single integer and the enum's member values must stay stable.
		Types = (PublishableItemTypeFlags)Conversions.ToInteger(rzSO.GetString(0));
		UserObjId = rzSO.GetString(1);
		if (!rzSO.IsNull(2))
			GroupIds = new KeyList(rzSO.GetSO(2));
		if (!rzSO.IsNull(3))
			PublishableItems = new PublishableItemCollection(rzSO.GetSO(3));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									Types,
									UserObjId,
									GroupIds,
									PublishableItems);
	}

	#endregion

}
}
