using System;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Base of the read-only requests that the query servers answer; the update server hands these on
/// to the query server too.
/// </summary>
[Serializable]
public abstract class QueryServerRequest : ServerRequest
{
	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		// Query requests read the database but never change it, so no lock is taken.
		return DBAccessLevel.ReadDB;
	}
}
}
