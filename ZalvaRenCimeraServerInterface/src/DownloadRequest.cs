using System.ServiceModel;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// Names the server file to download.
/// </summary>
[MessageContract]
public class DownloadRequest
{
	[MessageBodyMember]
	public string FilePath;
}
}
