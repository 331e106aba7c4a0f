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
		// Other forms of the members above, as the host plug-ins write them
		ShowInViewer = LocateInApplication,
		SwitchToNode = LocateInApplication,
		IssuesOpenSelectedIssueActiveModelCmdId = LocateInApplication,
		HighlightObjectsInModel = CreateIssue,
		IssuesSubmitCmdId = CreateIssue,
	}
}
