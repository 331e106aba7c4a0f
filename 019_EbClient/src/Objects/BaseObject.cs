using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the BaseObject WSG class contract.
    /// </summary>
	public class BaseObject : WsgEntityBase
		{		
		public string Code { get; set; }
		public int Id { get; set; }
		public string Name { get; set; }
		public int? ScopeId { get; set; }
		}
	}
