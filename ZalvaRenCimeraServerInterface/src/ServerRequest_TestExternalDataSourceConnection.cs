/*
 * Asks the server to test a connection to an external data source from only its type and
 * connection string, and needs no database access. SerializeObject writes the type and then the
 * connection string. The SerializedObject constructor reads them back by position, turning the
 * stored type text into an integer before casting it to the enum.
 */
using System;
using System.Runtime.Serialization;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{

[Serializable]
public class ServerRequest_TestExternalDataSourceConnection : ServerRequest
{
	#region Properties and Member Variables

	public ExternalDataSource.DataSourceType DataSourceType;
	public string ConnectionString;

	#endregion


	public ServerRequest_TestExternalDataSourceConnection (ExternalDataSource.DataSourceType rzDataSourceType, string rstrConnString)
	{
		DataSourceType = rzDataSourceType;
		ConnectionString = rstrConnString;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.None;
	}

	#region Serialization

	public ServerRequest_TestExternalDataSourceConnection (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_TestExternalDataSourceConnection (SerializedObject rzSO)
	{
		DataSourceType = (ExternalDataSource.DataSourceType)Conversions.ToInteger(rzSO.GetString(0));
		ConnectionString = rzSO.GetString(1);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									DataSourceType,
									ConnectionString);
	}

	#endregion

}
}
