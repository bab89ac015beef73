/*
 * Carries a publishable item to save, exposes it as the updated object through
 * IServerRequestUpdate, and requests shared-update database access.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdatePublishableItem : ServerRequest, IServerRequestUpdate
{
	#region Properties and Member Variables

	public PublishableItem PublishableItem;

	#endregion


	public ServerRequest_UpdatePublishableItem (PublishableItem rzPublishableItem)
	{
		PublishableItem = rzPublishableItem;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}


	#region Serialization

	CimeraObject IServerRequestUpdate.UpdatedObject
	{
		get { return PublishableItem; }
	}

	public ServerRequest_UpdatePublishableItem (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdatePublishableItem (SerializedObject rzSO)
	{
		// Rebuilds the item from slot 0 with the static PublishableItem.GetPublishableItem rather
		// than a constructor. The name resolves to the type here because the call is static, even
		// though a field has the same name.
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
