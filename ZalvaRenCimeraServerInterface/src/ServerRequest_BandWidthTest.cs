using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Measures the link: the server answers with a string of the length the client asks for.
/// </summary>
[Serializable]
public class ServerRequest_BandWidthTest : QueryServerRequest
{
	#region Properties and Member Variables

	public int ReturnStringLength;
	public string ReturnString;

	#endregion


	public ServerRequest_BandWidthTest (int rintReturnStringLength)
	{
		ReturnStringLength = rintReturnStringLength;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// The test touches no data, so nothing is started or locked.
		return DBAccessLevel.None;
	}

	public void BuildReturnString ()
	{
		ReturnString = new string('X', ReturnStringLength);
	}

	#region Serialization

	public ServerRequest_BandWidthTest (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_BandWidthTest (SerializedObject rzSO)
	{
		ReturnStringLength = rzSO.GetInt(0);
		ReturnString = rzSO.GetString(1);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ReturnStringLength,
									ReturnString);
	}

	#endregion

}
}
