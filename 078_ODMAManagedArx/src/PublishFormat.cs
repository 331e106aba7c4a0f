/*
 * Output formats for publishing, with fixed numeric values zero to two.
 */
namespace ODMAManagedArx 
{
	public enum PublishFormat
	{
		DWF = 0,
		PDF = 1,
		DWFx = 2
	}
}
