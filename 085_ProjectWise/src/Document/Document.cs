/*
 * Codes for a document's file type and item type; each member has an explicit integer, so listing
 * order does not matter.
 */
using System.Runtime;

namespace ProjectWise.Document
{
	public enum FileType
	{
		Text = 103,
		WordProcessor = 106,
		MicrosoftWord = 105,
		WordPad = 104,
		MicrosoftExcelSpreadsheet = 102,
		Executable = 101,
		Unknown = 0
	}

	/// <summary>
	/// Unknown is zero, the default for an unassigned ItemType.
	/// </summary>
	public enum ItemType
	{
		Satellite = 17,
		Set = 12,
		Overlay = 16,
		Abstract = 15,
		Redline = 13,
		Unknown = 0,
		Document = 1
	}
}
