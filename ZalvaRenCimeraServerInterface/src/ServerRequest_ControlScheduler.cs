/*
 * Asks the server to start or stop the scheduler and carries the scheduler's resulting state back
 * in Status, in the same request object.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Starts or stops the scheduler; the server fills Status with its new state.
/// </summary>
[Serializable]
public class ServerRequest_ControlScheduler : ServerRequest
{
	public enum Action
	{
		Start,
		Stop
	}

	#region Properties and Member Variables

	public Action ActionRequired;
	public CimeraServiceStatus Status;

	#endregion


	public ServerRequest_ControlScheduler (Action reActionRequired)
	{
		ActionRequired = reActionRequired;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Only the requesting user is read, from the cache.
		return DBAccessLevel.ReadCache;
	}

	#region Serialization

	public ServerRequest_ControlScheduler (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_ControlScheduler (SerializedObject rzSO)
	{
		ActionRequired = (Action)Conversions.ToInteger(rzSO.GetString(0));
		// Both enums travel in slots 0 and 1 and are read back as strings converted to integers;
		// Status goes out holding the enum's zero value until the server sets it.
		Status = (CimeraServiceStatus)Conversions.ToInteger(rzSO.GetString(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ActionRequired,
									Status);
	}

	#endregion

}
}
