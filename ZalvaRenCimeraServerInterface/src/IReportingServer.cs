/*
 * Declares the reporting server's WCF operations: a test call, the service status, and
 * per-database manager status and system info, which come back through ref parameters along with
 * an ErrorInfo.
 */
using System.ServiceModel;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// WCF contract of the reporting server.
/// </summary>
[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IReportingServer
{

	[OperationContract]
	string Test ();

	[OperationContract]
	CimeraServiceStatus GetStatus ();

	[OperationContract]
	int GetReportingManagerStatus (string rstrDBID, ref CimeraServiceStatus reStatus, ref ErrorInfo rzErr);

	[OperationContract]
	int GetSystemInfo (string rstrDBID, ref CimeraSystemInfo rzSystemInfo, ref ErrorInfo rzErr);
}
}
