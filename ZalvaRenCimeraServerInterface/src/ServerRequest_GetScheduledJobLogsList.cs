/*
 * Carries a job object id to the server and a list of log files back. Both travel as a positional
 * SerializedObject, the id in slot 0 and the list in slot 1. The serialization constructors
 * rebuild the request from that form, so the slot order in SerializeObject and in the reading
 * constructor must match.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the log files of one scheduled job.
/// </summary>
[Serializable]
public class ServerRequest_GetScheduledJobLogsList : ServerRequest
{
	#region Properties and Member Variables

	public string JobObjectID;
	/// <summary>
	/// Not set by the constructor, so it is serialized as a null slot until it is assigned.
	/// </summary>
	public Strings LogFiles;

	#endregion


	public ServerRequest_GetScheduledJobLogsList (string rstrJobObjectID)
	{
		JobObjectID = rstrJobObjectID;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The logs are files, so the database is not needed.
		return DBAccessLevel.None;
	}

	#region Serialization

	public ServerRequest_GetScheduledJobLogsList (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetScheduledJobLogsList (SerializedObject rzSO)
	{
		JobObjectID = rzSO.GetString(0);
		if (!rzSO.IsNull(1))
			LogFiles = new Strings(rzSO.GetSO(1));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									JobObjectID,
									LogFiles);
	}

	#endregion

}
}
