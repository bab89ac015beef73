/*
 * Carries a scheduled job to save, exposes it as the updated object through IServerRequestUpdate,
 * and requests shared-update database access. The job is serialized nested in slot 0 and rebuilt
 * from there with the ScheduledJob constructor.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_UpdateScheduledJob : ServerRequest, IServerRequestUpdate
{
	#region Properties and Member Variables

	public ScheduledJob ScheduledJob;

	#endregion


	public ServerRequest_UpdateScheduledJob (ScheduledJob rzJob)
	{
		ScheduledJob = rzJob;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}

	#region Serialization

	CimeraObject IServerRequestUpdate.UpdatedObject
	{
		get { return ScheduledJob; }
	}

	public ServerRequest_UpdateScheduledJob (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_UpdateScheduledJob (SerializedObject rzSO)
	{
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
