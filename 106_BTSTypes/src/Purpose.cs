/*
 * Purpose entry with a name and acknowledgement, response and confidentiality flags.
 */
using Newtonsoft.Json;

namespace BTSTypes
{
	/// <summary>
	/// Purpose entry
	/// </summary>
	public class Purpose : BtsEntity
	{
		public string Name { get; set; }
		public bool IsAcknowledgeRequired { get; set; }
		public bool IsResponseRequired { get; set; }
		public bool IsConfidential { get; set; }
	}
}
