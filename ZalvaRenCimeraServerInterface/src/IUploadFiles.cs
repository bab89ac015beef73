using System.ServiceModel;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// WCF contract for storing a file on the server. It is request/reply, so a failure (such as a file
/// that already exists) reaches the client.
/// </summary>
[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IUploadFiles
{

	[OperationContract]
	void UploadFile (NewRemoteFile rzRemoteFile);
}
}
