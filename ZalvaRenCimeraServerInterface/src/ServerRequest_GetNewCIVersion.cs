/*
 * Carries the id of the item to copy from and whether linked items are wanted, plus NewCIVersion
 * and LinkedItems for the reply. The four values are written and read as positions 0 to 3 of a
 * SerializedObject, so SerializeObject and the positional constructor must keep the same order.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Asks for a new version of an item, copied from the given stem or version; the server fills
/// NewCIVersion and, when asked, LinkedItems.
/// </summary>
[Serializable]
public class ServerRequest_GetNewCIVersion : ServerRequest
{
	#region Properties and Member Variables

	public string FromCIObjID;
	public bool LinkedItemsRequired;
	public CIVersion NewCIVersion;
	public LiveObjects LinkedItems;

	#endregion


	public ServerRequest_GetNewCIVersion (string rstrFromCIObjID, bool rblnLinkedItemsRequired)
	{
		FromCIObjID = rstrFromCIObjID;
		LinkedItemsRequired = rblnLinkedItemsRequired;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_GetNewCIVersion (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetNewCIVersion (SerializedObject rzSO)
	{
		FromCIObjID = rzSO.GetString(0);
		// The flag comes back as text and is parsed by the VB ToBoolean; for example "False" gives
		// false.
		LinkedItemsRequired = Conversions.ToBoolean(rzSO.GetString(1));
		// Each object-valued position is built only when it is not null, so unset results stay
		// null.
		if (!rzSO.IsNull(2))
			NewCIVersion = new CIVersion(rzSO.GetSO(2));
		if (!rzSO.IsNull(3))
			LinkedItems = new LiveObjects(rzSO.GetSO(3));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									FromCIObjID,
									LinkedItemsRequired,
									NewCIVersion,
									LinkedItems);
	}

	#endregion

}
}
