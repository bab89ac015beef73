/*
 * Carries one new publishable item to the server as the nested object in slot 0.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new publishable item (a user query or a dashboard).
/// </summary>
[Serializable]
public class ServerRequest_CreatePublishableItem : ServerRequest
{
	#region Properties and Member Variables

	public PublishableItem PublishableItem;

	#endregion


	public ServerRequest_CreatePublishableItem (PublishableItem rzPublishableItem)
	{
		PublishableItem = rzPublishableItem;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, matching ServerRequest_DeletePublishableItem.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_CreatePublishableItem (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreatePublishableItem (SerializedObject rzSO)
	{
		// The item is built by the static PublishableItem.GetPublishableItem rather than by a
		// base-class lookup such as GetCacheObject; an empty slot leaves the field null.
		if (!rzSO.IsNull(0))
			PublishableItem = PublishableItem.GetPublishableItem(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									PublishableItem);
	}

	#endregion

}
}
