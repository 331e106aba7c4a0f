/*
 * Names the issue commands; Undefined, listed first, has value zero and is the default.
 */
namespace IssuesPresentation
{
	public enum CommandIds
	{
		Undefined,
		Reload,
		ReloadAttachments,
		CreateIssue,
		Edit,
		Delete,
		AddComment,
		AddAttachment,
		CaptureAttachment,
		LocateInApplication,
		CloseIssue,
		ReopenIssue,
		TransitIssueState,
		Save,
	}
}
