using System;
using System.IO;
using System.ServiceModel;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// A downloaded file: its details travel as headers and its bytes as the streamed body. The receiver
/// reads FileByteStream to the end and then disposes the message.
/// </summary>
[MessageContract]
public class RemoteFile : IDisposable
{
	#region Properties and Member Variables

	[MessageHeader]
	public string FileName;

	[MessageHeader]
	public long Length;

	[MessageHeader]
	public DateTime LastUpdatedTimeUTC;

	[MessageBodyMember]
	public Stream FileByteStream;

	#endregion


	public RemoteFile ()
	{
	}

	public RemoteFile (FileInfo rzFileInfo, Stream rzFileByteStream)
	{
		FileName = rzFileInfo.Name;
		Length = rzFileInfo.Length;
		LastUpdatedTimeUTC = rzFileInfo.LastWriteTimeUtc;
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
