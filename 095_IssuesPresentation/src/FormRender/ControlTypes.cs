/*
 * Constant string names for the three form control kinds.
 */
namespace IssuesPresentation.FormRender
{
	public static class ControlTypes
	{
		public const string TextBox = "TextBox";
		public const string SelectList = "SelectList";
		public const string Checkbox = "Checkbox";
	}
}
