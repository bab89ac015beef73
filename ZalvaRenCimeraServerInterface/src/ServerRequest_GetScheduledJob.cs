/*
 * Carries one scheduled job id and, for the reply, the ScheduledJob, as positions 0 and 1 of a
 * SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one scheduled job by its object id.
/// </summary>
[Serializable]
public class ServerRequest_GetScheduledJob : QueryServerRequest
{
	#region Properties and Member Variables

	public string ObjectID;
	public ScheduledJob ScheduledJob;

	#endregion


	/// <summary>
	/// Sets only the id; the access level is inherited from QueryServerRequest.
	/// </summary>
	public ServerRequest_GetScheduledJob (string rstrObjectID)
	{
		ObjectID = rstrObjectID;
	}

	#region Serialization

	/// <summary>
	/// All state comes from the single string stored under "BASE".
	/// </summary>
	public ServerRequest_GetScheduledJob (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetScheduledJob (SerializedObject rzSO)
	{
		ObjectID = rzSO.GetString(0);
		// A null at index 1 leaves ScheduledJob null.
		if (!rzSO.IsNull(1))
			ScheduledJob = new ScheduledJob(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ObjectID,
									ScheduledJob);
	}

	#endregion

}
}
