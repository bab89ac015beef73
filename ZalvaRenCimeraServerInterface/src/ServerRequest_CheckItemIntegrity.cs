/*
 * Carries an item integrity check to the server and its findings back: the client picks the checks
 * and the valid links, item types and item ids to cover, and the server sets Errors. The request
 * is rebuilt from positional slots 0 to 4, so the constructor must read them in the order
 * SerializeObject writes them.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Checks the integrity of the selected items; the server fills Errors.
/// </summary>
[Serializable]
public class ServerRequest_CheckItemIntegrity : ServerRequest
{
	[Flags]
	public enum eCheckRequired
	{
		CILinks = 1
	}

	#region Properties and Member Variables

	public eCheckRequired CheckRequired;
	public KeyList ValidLinkKeys;
	public KeyList ItemTypeKeys;
	public KeyList ItemIds;
	public ItemIntegrityErrorsCollection Errors;

	#endregion


	public ServerRequest_CheckItemIntegrity (eCheckRequired reCheckRequired, KeyList rzValidLinkKeys, KeyList rzItemTypeKeys, KeyList rzItemIds)
	{
		CheckRequired = reCheckRequired;
		ValidLinkKeys = rzValidLinkKeys;
		ItemTypeKeys = rzItemTypeKeys;
		ItemIds = rzItemIds;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_CheckItemIntegrity (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CheckItemIntegrity (SerializedObject rzSO)
	{
		// The flags value is read back as a string and converted to an integer before the cast.
		CheckRequired = (eCheckRequired)Conversions.ToInteger(rzSO.GetString(0));
		// Empty slots leave their lists null; Errors stays null until the server has filled it.
		if (!rzSO.IsNull(1))
			ValidLinkKeys = new KeyList(rzSO.GetSO(1));
		if (!rzSO.IsNull(2))
			ItemTypeKeys = new KeyList(rzSO.GetSO(2));
		if (!rzSO.IsNull(3))
			ItemIds = new KeyList(rzSO.GetSO(3));
		if (!rzSO.IsNull(4))
			Errors = new ItemIntegrityErrorsCollection(rzSO.GetSO(4));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CheckRequired,
									ValidLinkKeys,
									ItemTypeKeys,
									ItemIds,
									Errors);
	}

	#endregion

}
}
