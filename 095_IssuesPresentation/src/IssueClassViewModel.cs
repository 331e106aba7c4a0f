using IssuesProvider.IrsModel;

namespace IssuesPresentation
{
    /// <summary>
    /// Issue class (category) of the project as the list shows it
    /// </summary>
    public class IssueClassViewModel
    {
        public IssueClassViewModel(IssueClass issueClass)
        {
            Object = issueClass;
        }

        public IssueClass Object { get; private set; }

        public string ClassName { get { return Object.ClassName; } }

        public string DisplayName { get { return Object.DisplayName; } }

        public override string ToString()
        {
            return DisplayName;
        }
    }
}
