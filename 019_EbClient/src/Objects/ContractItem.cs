using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the ContractItem WSG class contract.
    /// </summary>
	public class ContractItem : WsgEntityBase
		{		
		public int? ContractId { get; set; }
		public int? Id { get; set; }
		public int? ItemId { get; set; }
		public int? MaximumQuantity { get; set; }
		public string Measurement { get; set; }
		public int? MinimumQuantity { get; set; }
		public decimal? Price { get; set; }
		}
	}
