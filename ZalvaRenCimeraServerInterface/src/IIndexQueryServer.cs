using System.ServiceModel;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// WCF contract of the full-text query server; the results travel back inside the requests.
/// </summary>
[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IIndexQueryServer
{

	[OperationContract]
	string Test ();

	[OperationContract]
	int ProcessRequests (SecurityToken rzSecurityToken, CimeraDb rzCimeraDb, ref ServerRequests rzServerRequests, ref CimeraStatus rzStatus, ref ErrorInfo rzErr);
}
}
