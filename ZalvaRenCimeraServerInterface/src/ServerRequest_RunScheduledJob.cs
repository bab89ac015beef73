/*
 * Sends the id of one scheduled job to be run. The id is the only slot of its SerializedObject and
 * is read back as a string by the reading constructor.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Queues one scheduled job to run now.
/// </summary>
[Serializable]
public class ServerRequest_RunScheduledJob : ServerRequest
{
	#region Properties and Member Variables

	/// <summary>
	/// This is the only field, so the serialized form has a single slot and the SerializationInfo
	/// constructor simply chains to the SerializedObject one.
	/// </summary>
	public string ScheduledJobId;

	#endregion


	public ServerRequest_RunScheduledJob (string rstrScheduledJobId)
	{
		ScheduledJobId = rstrScheduledJobId;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The job is only read; the scheduler runs it later.
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_RunScheduledJob (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_RunScheduledJob (SerializedObject rzSO)
	{
		ScheduledJobId = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ScheduledJobId);
	}

	#endregion

}
}
