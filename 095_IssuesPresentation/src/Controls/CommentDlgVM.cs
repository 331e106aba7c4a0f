/*
 * View model of the comment dialog: label and button texts set by the caller, the entered comment,
 * and whether it may be accepted.
 */
using ProjectWise.Integrations.Common.Utils;

namespace IssuesPresentation.Controls
{
    public class CommentDlgVM : PropertyObservable
    {
        private string _commentText;

        public string WndTitle { get; set; }
        public string DescriptionLabel { get; set; }
        public string DescriptionText { get; set; }
        public string CommentLabel { get; set; }
        public string BtnOkText { get; set; }
        public string BtnCancelText { get; set; }

        /// <summary>
        /// The comment may stay empty (an optional note)
        /// </summary>
        public bool AllowEmptyComment { get; set; }

        public string CommentText
        {
            get { return _commentText; }
            set
            {
                _commentText = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CommentText));
                // CanAccept depends on the text, so its change is announced as well, and bindings
                // on it update as the user types.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanAccept));
            }
        }

        /// <summary>
        /// Whitespace-only text counts as empty. Changing AllowEmptyComment raises no notice, so
        /// bindings see the new value only at the next CommentText change.
        /// </summary>
        public bool CanAccept { get { return AllowEmptyComment || !string.IsNullOrWhiteSpace(CommentText); } }
    }
}
