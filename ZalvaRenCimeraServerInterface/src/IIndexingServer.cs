using System.ServiceModel;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// WCF contract of the indexing server.
/// </summary>
[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IIndexingServer
{

	[OperationContract]
	CimeraServiceStatus GetStatus ();

	[OperationContract]
	int GetSystemInfo (string rstrDBID, ref CimeraSystemInfo rzSystemInfo, ref ErrorInfo rzErr);
}
}
