using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// A request that updates one Cimera object exposes the object it updated.
/// </summary>
public interface IServerRequestUpdate
{
	CimeraObject UpdatedObject { get; }
}
}
