/*
 * Defines one allowed value for an item template and its description.
 */
using System.ComponentModel;
using WSGSharp;

namespace BTSTypes
{
	public class PredefinedValue
	{

		#region Properties

		public string Value { get; set; }

		public string Description { get; set; }

		#endregion Properties
	}
}
