/*
 * Sends a password change to the server with the user id, old password and new password joined and
 * encrypted under a session key, so only the ciphertext is held and serialized. GetDecryptedData
 * needs the same key to recover the three values. The request asks for shared-update database
 * access.
 */
using System;
using System.Data;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_SetPassword : ServerRequest
{
	#region Properties and Member Variables

	private string mstrEncryptedData;

	#endregion


	public ServerRequest_SetPassword (string rstrUserObjID, string rstrOldPass, string rstrNewPass, string rstrSessionKey)
	{
		// GetDecryptedData splits on this same U+0003 character, so the fields come back by
		// position in this order.
		string strDataToEncrypt = rstrUserObjID + "\u0003" + rstrOldPass + "\u0003" + rstrNewPass;
		mstrEncryptedData = SecurityServices.Encrypt(strDataToEncrypt, rstrSessionKey);
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.SharedUpdate;
	}


	public void GetDecryptedData (ref string rstrUserObjID, ref string rstrOldPass, ref string rstrNewPass, string rstrSessionKey)
	{
		string strUnencryptedData = SecurityServices.Decrypt(mstrEncryptedData, rstrSessionKey);
		string[] strInfo = strUnencryptedData.Split('\u0003');

		rstrUserObjID = strInfo[0];
		rstrOldPass = strInfo[1];
		rstrNewPass = strInfo[2];
	}

	#region Serialization

	/// <summary>
	/// The standard serialization path passes the whole object as one string under the key "BASE",
	/// which is parsed into a SerializedObject and handed to the constructor below.
	/// </summary>
	public ServerRequest_SetPassword (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_SetPassword (SerializedObject rzSO)
	{
		mstrEncryptedData = rzSO.GetString(0);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									mstrEncryptedData);
	}

	#endregion

}
}
