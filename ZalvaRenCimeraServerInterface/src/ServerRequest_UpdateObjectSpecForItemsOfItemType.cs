/*
 * Names an item type by object id and carries two flags, UpdateCIorStem and UpdateCIV, for the
 * server to act on; it requests shared-update database access. SerializeObject writes the id and
 * then the two flags. The SerializedObject constructor reads all three back as strings by position
 * and converts the flags with Conversions.ToBoolean, so the stored text "True" or "False" becomes
 * a bool again.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateObjectSpecForItemsOfItemType : ServerRequest
{
	#region Properties and Member Variables

	public string ItemTypeObjId;
	public bool UpdateCIorStem;
	public bool UpdateCIV;

	#endregion


	public ServerRequest_UpdateObjectSpecForItemsOfItemType (string rstrItemTypeObjId, bool rblnUpdateCIorStem, bool rblnUpdateCIV)
	{
		ItemTypeObjId = rstrItemTypeObjId;
		UpdateCIorStem = rblnUpdateCIorStem;
		UpdateCIV = rblnUpdateCIV;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_UpdateObjectSpecForItemsOfItemType (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateObjectSpecForItemsOfItemType (SerializedObject rzSO)
	{
		ItemTypeObjId = rzSO.GetString(0);
		UpdateCIorStem = Conversions.ToBoolean(rzSO.GetString(1));
		UpdateCIV = Conversions.ToBoolean(rzSO.GetString(2));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ItemTypeObjId,
									UpdateCIorStem,
									UpdateCIV);
	}

	#endregion

}
}
