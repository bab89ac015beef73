/*
 * Declares the update server's WCF operations: service checks, database listing, manager control,
 * cache downloads, logon and batched requests. Most take a database id, return an int and pass
 * results and error details back by ref.
 */
using System.ServiceModel;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

/// <summary>
/// WCF contract of the update server. Every ref parameter is read by the server as well as written,
/// so clients pass real objects (a new ErrorInfo, a new CimeraSystemInfo) rather than null.
/// </summary>
[ServiceContract(Namespace = "http://zalvaren.com")]
public interface IUpdateServer
{

	[OperationContract]
	string Test ();

	[OperationContract]
	CimeraStatus.DBStatus GetStatus ();

	[OperationContract]
	int GetSystemInfo (string rstrDBID, ref CimeraSystemInfo rzSystemInfo, ref ErrorInfo rzErr);

	[OperationContract]
	bool UseWindowsAuthentication ();

	[OperationContract]
	int GetAuthenticatedUser (ref string rstrWindowsUserID, ref ErrorInfo rzErr);

	[OperationContract]
	int GetDBList (ref CimeraDbCollection rzCimeraDbs, string rstrWindowsUserID, ref ErrorInfo rzErr);

	[OperationContract]
	int StartCimeraDBManager (string rstrDBID, ref ErrorInfo rzErr);

	[OperationContract]
	int StopCimeraDBManager (string rstrDBID, ref ErrorInfo rzErr);

	[OperationContract]
	int PauseCimeraDBManager (string rstrDBID, ref ErrorInfo rzErr);

	[OperationContract]
	int GetSystemStatus (string rstrDBID, ref CimeraStatus rzStatus, ref ErrorInfo rzErr);

	[OperationContract]
	int GetEntireCache (string rstrDBID, ref CacheObjectCollection rzCacheObjects, ref int rintCacheLevel, ref ErrorInfo rzErr);

	/// <summary>
	/// Unlike GetEntireCache, this hands back added or updated objects as CacheObjects and deleted
	/// ones only as one string; both calls pass the cache level by ref.
	/// </summary>
	[OperationContract]
	int GetCacheUpdates (string rstrDBID, ref CacheObjects rAddedUpdatedCacheObjects, ref string rDeletedCacheObjectList, ref int rintCacheLevel, ref ErrorInfo rzErr);

	/// <summary>
	/// Takes no user id or key, unlike Security_AuthenticateLogon; the session id comes back by ref
	/// with the database, user, privileges and readable buckets.
	/// </summary>
	[OperationContract]
	int Security_LogonAuthenticatedUser (string rstrDBID, ref string rstrSessionID, ref CimeraDb rzCimeraDb, ref User rzUser, ref MemberPrivileges rzMemberPrivileges, ref ReadPermittedBucketsAndItemTypes rzReadPermittedBucketsAndItemTypes, ref CimeraStatus rzStatus, ref ErrorInfo rzErr);

	[OperationContract]
	int Security_RequestLogon (string rstrDBID, string rstrUserid, ref string rstrSessionID, ref string rstrEncryptedSessionKey, ref ErrorInfo rzErr);

	/// <summary>
	/// The session id is an input here, where Security_RequestLogon returns one by ref together
	/// with an encrypted session key.
	/// </summary>
	[OperationContract]
	int Security_AuthenticateLogon (string rstrDBID, string rstrSessionID, string rstrAuthenticationKey, ref CimeraDb rzCimeraDb, ref User rzUser, ref MemberPrivileges rzMemberPrivileges, ref ReadPermittedBucketsAndItemTypes rzReadPermittedBucketsAndItemTypes, ref CimeraStatus rzStatus, ref ErrorInfo rzErr);

	/// <summary>
	/// Names the database by id, where the query servers' ProcessRequests take a CimeraDb; the
	/// requests return by ref carrying their results.
	/// </summary>
	[OperationContract]
	int ProcessRequests (SecurityToken rzSecurityToken, string rstrDBID, ref ServerRequests rzServerRequests, ReasonInfo rzReason, ref LiveObjects rzObjectBucket, ref CimeraStatus rzStatus, ref ErrorInfo rzErr);
}
}
