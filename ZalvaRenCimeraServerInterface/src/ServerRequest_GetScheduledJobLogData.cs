/*
 * Carries a job id and a log file name, plus LogFileData for the reply, as three string positions,
 * 0 to 2, of a SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Reads one log file of one scheduled job into LogFileData.
/// </summary>
[Serializable]
public class ServerRequest_GetScheduledJobLogData : ServerRequest
{
	#region Properties and Member Variables

	public string JobObjectID;
	public string LogFileName;
	public string LogFileData;

	#endregion


	public ServerRequest_GetScheduledJobLogData (string rstrJobObjectID, string rstrLogFileName)
	{
		JobObjectID = rstrJobObjectID;
		LogFileName = rstrLogFileName;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The logs are files, so the database is not needed.
		return DBAccessLevel.None;
	}

	#region Serialization

	public ServerRequest_GetScheduledJobLogData (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetScheduledJobLogData (SerializedObject rzSO)
	{
		JobObjectID = rzSO.GetString(0);
		LogFileName = rzSO.GetString(1);
		// All three values are plain strings read without null checks, so LogFileData comes back
		// as whatever GetString returns for index 2.
		LogFileData = rzSO.GetString(2);
	}

	public override SerializedObject SerializeObject ()
	{
		// The order JobObjectID, LogFileName, LogFileData must match the reads in the positional
		// constructor.
		return new SerializedObject(this.GetType().Name,
									null,
									JobObjectID,
									LogFileName,
									LogFileData);
	}

	#endregion

}
}
