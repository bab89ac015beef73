/*
 * Carries no input. The four fields hold the scheduled jobs, the scheduler status and the keys of
 * the queued and running jobs, written in that order as slots 0 to 3 of a SerializedObject and
 * read back from the same slots.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads every scheduled job plus the scheduler's status and the ids of its queued and running
/// jobs.
/// </summary>
[Serializable]
public class ServerRequest_GetScheduledJobs : ServerRequest
{
	#region Properties and Member Variables

	public ScheduledJobCollection ScheduledJobs;
	public CimeraServiceStatus SchedulerStatus;
	public KeyList QueuedJobs;
	public KeyList RunningJobs;

	#endregion


	public ServerRequest_GetScheduledJobs ()
	{
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.ReadDB;
	}

	#region Serialization

	public ServerRequest_GetScheduledJobs (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetScheduledJobs (SerializedObject rzSO)
	{
		if (!rzSO.IsNull(0))
			ScheduledJobs = new ScheduledJobCollection(rzSO.GetSO(0));
		// SchedulerStatus is an enum written as its value and read back by converting the string
		// form to an integer, so its member values must stay stable; a slot that does not convert
		// to an integer makes this line throw.
		SchedulerStatus = (CimeraServiceStatus)Conversions.ToInteger(rzSO.GetString(1));
		if (!rzSO.IsNull(2))
			QueuedJobs = new KeyList(rzSO.GetSO(2));
		if (!rzSO.IsNull(3))
			RunningJobs = new KeyList(rzSO.GetSO(3));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ScheduledJobs,
									SchedulerStatus,
									QueuedJobs,
									RunningJobs);
	}

	#endregion

}
}
