/*
 * Rates the notes on a transition as none, optional or required, numbered from one.
 */
using System.Web;

using System.Web.Script.Serialization;
using System.Windows;

namespace IssuesProvider.IrsModel
{
	public enum TransitionNotesEnum
	{
		None = 1,
		Optional = 2,
		Required = 3
	}
}
