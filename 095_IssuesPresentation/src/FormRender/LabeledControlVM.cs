using System.Collections.Generic;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;

namespace IssuesPresentation.FormRender
{
    /// <summary>
    /// A labeled control of an issue form: its label, type and the issue property it shows
    /// </summary>
    public class LabeledControlVM : PropertyObservable
    {
        private object _dataContext;

        public LabeledControlVM(string elementId)
        {
            ElementId = elementId;
        }

        public string ElementId { get; private set; }

        public string DisplayLabel { get; set; }

        /// <summary>
        /// Kind of control (ControlTypes)
        /// </summary>
        public string Type { get; set; }

        /// <summary>
        /// Name of the issue property the control shows
        /// </summary>
        public string ValueBinding { get; set; }

        /// <summary>
        /// List items of a select list, as the form definition writes them (one a line)
        /// </summary>
        public string ListItemsRaw { get; set; }

        public List<string> ListItems
        {
            get { return (ListItemsRaw ?? "").Split('\n').Select(i => i.Trim()).Where(i => i.Length > 0).ToList(); }
        }

        /// <summary>
        /// The issue the control shows (an IssueViewModel)
        /// </summary>
        public object DataConext
        {
            get { return _dataContext; }
            set
            {
                _dataContext = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Value));
            }
        }

        public object Value
        {
            get
            {
                var issue = _dataContext as IssueViewModel;
                object value = null;
                if (issue != null && ValueBinding != null && issue.Issue.Instance.properties != null)
                    issue.Issue.Instance.properties.TryGetValue(ValueBinding, out value);
                return value;
            }
            set
            {
                var issue = _dataContext as IssueViewModel;
                if (issue == null || ValueBinding == null) return;
                issue.Issue.Instance.properties[ValueBinding] = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Value));
            }
        }
    }
}
