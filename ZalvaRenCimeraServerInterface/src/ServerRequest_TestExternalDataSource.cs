/*
 * Asks the server to run SQL against an external data source and carries the result set back. The
 * request holds the source type, connection string, last successful run time and time zone index,
 * and needs no database access. SerializeObject writes those five values at fixed positions and
 * appends the results as XML with schema only when results exist. The SerializedObject constructor
 * reads the values back from the same positions and treats a null slot 5 as no results.
 */
using System;
using System.Data;
using System.Runtime.Serialization;
using System.IO;
using System.Text;

using Microsoft.VisualBasic.CompilerServices;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
[Serializable]
public class ServerRequest_TestExternalDataSource : ServerRequest
{
	#region Properties and Member Variables

	public ExternalDataSource.DataSourceType DataSourceType;
	public string ConnectionString;
	public string SQL;
	public CimeraDateTime LastSuccessfulRunUTC;
	public int TimeZoneIndex;
	/// <summary>
	/// Null until results are set; while null, it is left out of the serialized form.
	/// </summary>
	public DataSet Results;

	#endregion

	public ServerRequest_TestExternalDataSource (ExternalDataSource.DataSourceType rzDataSourceType, string rstrConnString, string rstrSQL, CimeraDateTime rzLastSuccessfulRunUTC, int rintTimeZoneIndex)
	{
		DataSourceType = rzDataSourceType;
		ConnectionString = rstrConnString;
		SQL = rstrSQL;
		LastSuccessfulRunUTC = rzLastSuccessfulRunUTC;
		TimeZoneIndex = rintTimeZoneIndex;
	}

	public override ServerRequest.DBAccessLevel DBAccessRequired()
	{
		return DBAccessLevel.None;
	}


	#region Serialization

	public ServerRequest_TestExternalDataSource (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_TestExternalDataSource (SerializedObject rzSO)
	{
		DataSourceType = (ExternalDataSource.DataSourceType)Conversions.ToInteger(rzSO.GetString(0));
		ConnectionString = rzSO.GetString(1);
		SQL = rzSO.GetString(2);
		LastSuccessfulRunUTC = new CimeraDateTime(rzSO.GetString(3));
		TimeZoneIndex = rzSO.GetInt(4);

		// Slot 5 holds a value only when SerializeObject had results to append.
		if (!rzSO.IsNull(5))
		{
			using (StringReader sr = new StringReader(rzSO.GetString(5)))
			{
				Results = new DataSet("EDS");
				Results.ReadXml(sr);
			}
		}
	}

	public override SerializedObject SerializeObject ()
	{
		SerializedObject so = new SerializedObject(this.GetType().Name,
													null,
													DataSourceType,
													ConnectionString,
													SQL,
													LastSuccessfulRunUTC.ToString(),
													TimeZoneIndex);

		if (Results != null)
		{
			StringBuilder sb = new StringBuilder();
			using (StringWriter sw = new StringWriter(sb))
			{
				// Writing the schema lets ReadXml in the deserializing constructor rebuild column
				// types as well as values.
				Results.WriteXml(sw, XmlWriteMode.WriteSchema);
				so.Add(sb.ToString());
			}
		}

		return so;
	}

	#endregion

}
}
