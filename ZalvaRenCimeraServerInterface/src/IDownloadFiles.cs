/*
 * Declares a WCF service contract with one operation that returns a RemoteFile for a
 * DownloadRequest and can fault with FileNotFoundException.
 */
using System.IO;
using System.ServiceModel;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IDownloadFiles
{

	[OperationContract]
	[FaultContract(typeof(FileNotFoundException))]
	RemoteFile DownloadFile (DownloadRequest rzRequest);
}
}
