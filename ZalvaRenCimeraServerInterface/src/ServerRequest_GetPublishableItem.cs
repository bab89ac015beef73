/*
 * Carries one query id and, for the reply, a PublishableItem, as positions 0 and 1 of a
 * SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one publishable item by its object id.
/// </summary>
[Serializable]
public class ServerRequest_GetPublishableItem : QueryServerRequest
{
	#region Properties and Member Variables

	public string QueryId;
	public PublishableItem PublishableItem;

	#endregion


	public ServerRequest_GetPublishableItem (string rstrQueryId)
	{
		QueryId = rstrQueryId;
	}

	#region Serialization

	/// <summary>
	/// All state comes from the string stored under "BASE".
	/// </summary>
	public ServerRequest_GetPublishableItem (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetPublishableItem (SerializedObject rzSO)
	{
		QueryId = rzSO.GetString(0);
		// The item is rebuilt by the static PublishableItem.GetPublishableItem factory, not a
		// constructor, and only when index 1 holds a value.
		if (!rzSO.IsNull(1))
			PublishableItem = PublishableItem.GetPublishableItem(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									QueryId,
									PublishableItem);
	}

	#endregion

}
}
