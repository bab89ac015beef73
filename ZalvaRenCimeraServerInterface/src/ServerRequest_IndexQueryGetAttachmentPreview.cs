/*
 * Sends an attachment id and a query string and receives the highlighted text in HighlitText. The
 * three strings are slots 0 to 2 of its SerializedObject.
 */
using System;
using System.Runtime.Serialization;

using ZalvaRen.Cimera.Common;


namespace ZalvaRen.Cimera.Server
{
/// <summary>
/// Returns the indexed text of one attachment with the matches of Query highlighted.
/// </summary>
[Serializable]
public class ServerRequest_IndexQueryGetAttachmentPreview : QueryServerRequest
{
	#region Properties and Member Variables

	public string ILMID;
	public string Query;
	public string HighlitText;

	#endregion


	public ServerRequest_IndexQueryGetAttachmentPreview (string rstrILMID, string rstrQuery)
	{
		ILMID = rstrILMID;
		Query = rstrQuery;
	}

	#region Serialization

	public ServerRequest_IndexQueryGetAttachmentPreview (SerializationInfo info, StreamingContext context) : this(new SerializedObject(info.GetString("BASE")))
	{
	}

	public ServerRequest_IndexQueryGetAttachmentPreview (SerializedObject rzSO)
	{
		ILMID = rzSO.GetString(0);
		Query = rzSO.GetString(1);
		// Unlike the object slots in the other requests, these string slots are read without an
		// IsNull check. HighlitText stays unset until the request is answered.
		HighlitText = rzSO.GetString(2);
	}

	public override SerializedObject SerializeObject ()
	{
		return new SerializedObject(this.GetType().Name,
									null,
									ILMID,
									Query,
									HighlitText);
	}

	#endregion

}
}
