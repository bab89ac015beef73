/*
 * Carries a configuration item to update and, once set, the updated item, exposing the updated one
 * through IServerRequestUpdate. The access level depends on the item's link sets: any link whose
 * change type is Reverse raises the level from shared update to shared update plus NAK. Both items
 * are serialized as nested objects in slots 0 and 1. On deserialization the stored class name
 * chooses CIStem, CIVersion or NonVersionableCI.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using Microsoft.VisualBasic;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
[KnownType(typeof(CIStem))]
[KnownType(typeof(CIVersion))]
[KnownType(typeof(NonVersionableCI))]
public class ServerRequest_UpdateCI : ServerRequest, IServerRequestUpdate
{
	#region Properties and Member Variables

	public CIObject CIToUpdate;
	public CIObject UpdatedCI;

	#endregion


	public ServerRequest_UpdateCI (CIObject rzCIToUpdate)
	{
		CIToUpdate = rzCIToUpdate;
	}

	/// <summary>
	/// Example: one link set with two links, the second with ChangeType Reverse, returns
	/// SharedUpdatePlusNAK as soon as that link is reached. A null item or null LinkSets returns
	/// SharedUpdate at once.
	/// </summary>
	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		if (CIToUpdate == null)
			return DBAccessLevel.SharedUpdate;

		if (CIToUpdate.LinkSets == null)
			return DBAccessLevel.SharedUpdate;

		foreach(LinkSet ls in CIToUpdate.LinkSets)
		{
			foreach(CILinkData cild in ls.CILinks)
			{
				if (cild.ChangeType == CILinkData.LinkChange.Reverse)
					return DBAccessLevel.SharedUpdatePlusNAK;
			}
		}
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	CimeraObject IServerRequestUpdate.UpdatedObject
	{
		get { return UpdatedCI; }
	}

	public ServerRequest_UpdateCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateCI (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
		{
			SerializedObject zCISO = rzSO.GetSO(0);

			string strClassName = zCISO.ClassName;

			// A class name that matches none of the three leaves the field null.
			if (strClassName == typeof(CIStem).Name)
			{
				CIToUpdate = new CIStem(zCISO);
			}
			else if (strClassName == typeof(CIVersion).Name)
			{
				CIToUpdate = new CIVersion(zCISO);
			}
			else if (strClassName == typeof(NonVersionableCI).Name)
			{
				CIToUpdate = new NonVersionableCI(zCISO);
			}
		}

		if (!rzSO.IsNull(1))
		{
			SerializedObject zCISO = rzSO.GetSO(1);

			string strClassName = zCISO.ClassName;

			if (strClassName == typeof(CIStem).Name)
			{
				UpdatedCI = new CIStem(zCISO);
			}
			else if (strClassName == typeof(CIVersion).Name)
			{
				UpdatedCI = new CIVersion(zCISO);
			}
			else if (strClassName == typeof(NonVersionableCI).Name)
			{
				UpdatedCI = new NonVersionableCI(zCISO);
			}
		}
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CIToUpdate,
									UpdatedCI);
	}

	#endregion

}
}
