using System;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Which kinds of publishable item a request asks for; the values combine.
/// </summary>
[Flags]
public enum PublishableItemTypeFlags
{
	UserQuery = 1,
	Dashboard = 2,
	eAction = 4,
	eBroadcast = 8
}
}
