/*
 * Configuration item update request that adds no data of its own. It serializes by wrapping the
 * base class's serialized form under its own type name. It deserializes by passing that nested
 * base form to the base constructor.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

[Serializable]
public class ServerRequest_UpdateCI_Silent : ServerRequest_UpdateCI
{
	public ServerRequest_UpdateCI_Silent (CIObject rzCIToUpdate) : base(rzCIToUpdate)
	{
	}

	#region Serialization

	public ServerRequest_UpdateCI_Silent (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateCI_Silent (SerializedObject rzSO) : base(rzSO.SerializedBaseClass)
	{
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									base.SerializeObject());
	}

	#endregion

}
}
