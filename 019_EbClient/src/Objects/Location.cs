using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the Location WSG class contract.
    /// </summary>
	public class Location : BaseObject
		{		
		public int? ClassId { get; set; }
		public string ClassName { get; set; }
		public bool? InDefaultScope { get; set; }
		public bool? InDefaultVisibleScope { get; set; }
		public bool? IsTemplate { get; set; }
		public string ScopeName { get; set; }
		public int? TemplateId { get; set; }
		}
	}
