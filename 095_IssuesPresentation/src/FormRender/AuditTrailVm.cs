/*
 * Flattens an issue's audit records into grid rows, newest first: one row for each changed
 * property, or a single row for a record without changes. Init stores the issue and the map from
 * property names to labels, binds the given grid to Rows and fills it. UpdateAuditTrail can be
 * called again to rebuild the rows from the issue's current records.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using ProjectWise.Integrations.Common.Utils;

namespace IssuesPresentation.FormRender
{
    /// <summary>
    /// The audit trail of an issue as rows: who changed which property (by its label) from what to what
    /// </summary>
    public class AuditTrailVm : PropertyObservable
    {
        /// <summary>
        /// One displayed line; RecordDate is already text, in the current culture's short date and
        /// time pattern.
        /// </summary>
        public class Row
        {
            public string RecordBy { get; set; }
            public string RecordDate { get; set; }
            public string Action { get; set; }
            public string Property { get; set; }
            public string OldValue { get; set; }
            public string NewValue { get; set; }
        }

        private IssueViewModel _issue;
        private Dictionary<string, string> _propNames = new Dictionary<string, string>();

        public AuditTrailVm()
        {
            Rows = new ObservableCollection<Row>();
        }

        public ObservableCollection<Row> Rows { get; private set; }

        public void Init(IssueViewModel issue, DataGrid grid, Dictionary<string, string> propNames, Dictionary<string, string> propTypes)
        {
            _issue = issue;
            // With a null map, properties show under their raw names.
            _propNames = propNames ?? new Dictionary<string, string>();
            // Rows stays the same collection object for the life of the view model, so the grid
            // keeps following it as it is cleared and refilled.
            if (grid != null) grid.ItemsSource = Rows;
            UpdateAuditTrail();
        }

        public void UpdateAuditTrail()
        {
            Rows.Clear();
            if (_issue == null) return;
            // Descending order by RecordDate puts the latest record on top; the changes of one
            // record repeat its user, date and action on each row.
            foreach (var record in _issue.Issue.AuditRecords.OrderByDescending(r => r.RecordDate))
            {
                var changes = record.Changes;
                if (changes == null || changes.Count == 0)
                {
                    Rows.Add(new Row { RecordBy = record.RecordBy, RecordDate = record.RecordDate.ToString("g"), Action = record.Action });
                    continue;
                }
                foreach (var change in changes)
                {
                    string label;
                    // A property shows its label where the map has one, else its raw name: with
                    // the map {"state": "Status"}, a change of state shows as Status.
                    Rows.Add(new Row
                    {
                        RecordBy = record.RecordBy,
                        RecordDate = record.RecordDate.ToString("g"),
                        Action = record.Action,
                        Property = _propNames.TryGetValue(change.Property, out label) ? label : change.Property,
                        OldValue = change.OldValue,
                        NewValue = change.NewValue
                    });
                }
            }
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Rows));
        }
    }
}
