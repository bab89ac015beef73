using System;
using System.IO;
using System.ServiceModel;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// A file to upload: the server path and time stamp travel as headers and the bytes as the streamed
/// body. The server gives the stored file the LastUpdatedTimeUTC sent.
/// </summary>
[MessageContract]
public class NewRemoteFile : IDisposable
{
	#region Properties and Member Variables

	[MessageHeader]
	public string Filepath;

	[MessageHeader]
	public DateTime LastUpdatedTimeUTC;

	[MessageBodyMember]
	public Stream FileByteStream;

	#endregion


	public NewRemoteFile ()
	{
	}

	public NewRemoteFile (string rstrFilepath, DateTime rdteLastUpdatedTimeUTC, Stream rzFileByteStream)
	{
		Filepath = rstrFilepath;
		LastUpdatedTimeUTC = rdteLastUpdatedTimeUTC;
		FileByteStream = rzFileByteStream;
	}

	public void Dispose ()
	{
		if (FileByteStream != null)
		{
			FileByteStream.Close();
			FileByteStream = null;
		}
	}
}
}
