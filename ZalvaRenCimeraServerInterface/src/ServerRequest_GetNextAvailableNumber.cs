/*
 * Carries a counter key name and, for the reply, the number taken from it, serialized as positions
 * 0 and 1.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Takes the next number of a named counter; the server fills NextAvailableNumber.
/// </summary>
[Serializable]
public class ServerRequest_GetNextAvailableNumber : ServerRequest
{
	#region Properties and Member Variables

	public string KeyName;
	/// <summary>
	/// Because this is an int, it is 0 until set; it is read with GetInt rather than parsed from a
	/// string.
	/// </summary>
	public int NextAvailableNumber;

	#endregion


	public ServerRequest_GetNextAvailableNumber (string rstrKeyName)
	{
		KeyName = rstrKeyName;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Declares SharedUpdatePlusNAK, which no other request in this set uses.
		return DBAccessLevel.SharedUpdatePlusNAK;
	}

	#region Serialization

	public ServerRequest_GetNextAvailableNumber (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetNextAvailableNumber (SerializedObject rzSO)
	{
		KeyName = rzSO.GetString(0);
		NextAvailableNumber = rzSO.GetInt(1);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									KeyName,
									NextAvailableNumber);
	}

	#endregion

}
}
