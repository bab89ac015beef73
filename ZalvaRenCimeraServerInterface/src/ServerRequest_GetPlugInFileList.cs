/*
 * Carries no input and returns a SerializableFileInfoCollection, serialized as the single value
 * after the type name and null.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Lists the files in the database's plug-in master folder.
/// </summary>
[Serializable]
public class ServerRequest_GetPlugInFileList : QueryServerRequest
{
	#region Properties and Member Variables

	public SerializableFileInfoCollection PlugInFiles;

	#endregion


	/// <summary>
	/// Nothing to set here; the access level is inherited from QueryServerRequest.
	/// </summary>
	public ServerRequest_GetPlugInFileList ()
	{
	}

	#region Serialization

	public ServerRequest_GetPlugInFileList (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_GetPlugInFileList (SerializedObject rzSO)
	{
		// A null at index 0 leaves PlugInFiles null.
		if (!rzSO.IsNull(0))
			PlugInFiles = new SerializableFileInfoCollection(rzSO.GetSO(0));
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									PlugInFiles);
	}

	#endregion

}
}
