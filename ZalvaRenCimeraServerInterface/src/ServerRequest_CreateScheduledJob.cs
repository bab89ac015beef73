/*
 * Carries one new scheduled job to the server as the nested object in slot 0.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Sends a new scheduled job.
/// </summary>
[Serializable]
public class ServerRequest_CreateScheduledJob : ServerRequest
{
	#region Properties and Member Variables

	public ScheduledJob ScheduledJob;

	#endregion


	public ServerRequest_CreateScheduledJob (ScheduledJob rzScheduledJob)
	{
		ScheduledJob = rzScheduledJob;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// SharedUpdate is the UpdateDB level, value 4, matching ServerRequest_DeleteScheduledJob.
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	public ServerRequest_CreateScheduledJob (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_CreateScheduledJob (SerializedObject rzSO)
	{
		// The job is rebuilt by the ScheduledJob constructor with no class-name lookup; an empty
		// slot leaves the field null.
		if (!rzSO.IsNull(0))
			ScheduledJob = new ScheduledJob(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ScheduledJob);
	}

	#endregion

}
}
