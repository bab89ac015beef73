using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a mail message to be delivered by the messaging manager on behalf of the user.
/// </summary>
[Serializable]
public class ServerRequest_EmailCustomRequest : ServerRequest
{
	#region Properties and Member Variables

	public CimeraMailMessage CimeraMailMessage;

	#endregion


	public ServerRequest_EmailCustomRequest (CimeraMailMessage rzCimeraMailMessage)
	{
		CimeraMailMessage = rzCimeraMailMessage;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The message is queued for delivery; only the cache is read.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_EmailCustomRequest (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_EmailCustomRequest (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
			CimeraMailMessage = new CimeraMailMessage(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									CimeraMailMessage);
	}

	#endregion

}
}
