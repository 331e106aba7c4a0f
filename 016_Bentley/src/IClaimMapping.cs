/*
 * Pairs claim type URIs with keys, and optionally with search result fields.
 */
namespace Bentley
{
	public interface IClaimMapping
	{
		string  ClaimTypeUri{get;set;}
		string ClaimTypeKey{get;set;}
	   
	}
	
	public interface IImsClaimMapping : IClaimMapping
	{
		string SearchResultField{get; set;}
	}
}
