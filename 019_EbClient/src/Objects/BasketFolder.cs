using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the BasketFolder WSG class contract.
    /// </summary>
	public class BasketFolder : BaseObject
		{		
		[RelatedClass("AllItemsInFolder", "EBBaseClass!poly", Direction.Forward, false)]
		public BaseObject[] AllItemsInFolder { get; set; }
		}
	}
