using System.Collections.Generic;

namespace IssuesPresentation
{
	// Encapsulates the UI mechanism for invoking a user to a file.
	//		This allows easier testing: keep the logic of 'attach issue' 
	//		but drop dependency on UI interactions.
	public interface ISelectFileProvider
	{
		string SelectFile(string dialogTitle, string fileTypeName, List<string> allowedExtenstions);
		List<string> SelectFiles(string dialogTitle, string fileTypeName, List<string> allowedExtenstions);
	}
}
