/*
 * Carries the item to copy and, for the reply, the copied item; both are CIObjects serialized as
 * positions 0 and 1.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Asks for a new item copied from CIObjectToCopy; the server fills CopiedCI.
/// </summary>
[Serializable]
public class ServerRequest_GetNewCopiedCI : ServerRequest
{
	#region Properties and Member Variables

	public CIObject CIObjectToCopy;
	public CIObject CopiedCI;

	#endregion


	public ServerRequest_GetNewCopiedCI (CIObject rzCIObjectToCopy)
	{
		CIObjectToCopy = rzCIObjectToCopy;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The copy is built from the cache only.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_GetNewCopiedCI (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetNewCopiedCI (SerializedObject rzSO)
	{
		// Both positions are rebuilt through the inherited GetCIObject, and each is guarded, so a
		// null source or result stays null.
		if (!rzSO.IsNull(0))
			CIObjectToCopy = GetCIObject(rzSO.GetSO(0));
		if (!rzSO.IsNull(1))
			CopiedCI = GetCIObject(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		// The source item travels back with the reply, because it stays among the serialized
		// values.
		return new SerializedObject(this.GetType().Name,
									null,
									CIObjectToCopy,
									CopiedCI);
	}

	#endregion

}
}
