/*
 * Wraps an issue attachment for display, exposing its name and caption and loading its image
 * lazily. The first read of Image starts a background task that reads Attachment.Image and returns
 * null in the meantime; ImageLoading stops a second load from starting while one runs. When the
 * task ends, the result is stored, and change notices for ImageLoading and Image prompt bindings
 * to read Image again.
 */
using System.Threading.Tasks;
using System.Windows.Media.Imaging;
using IssuesProvider.IrsModel;
using ProjectWise.Integrations.Common.Utils;

namespace IssuesPresentation
{
    /// <summary>
    /// Attachment of an issue; its image loads in the background
    /// </summary>
    public class AttachmentViewModel : PropertyObservable
    {
        private readonly IssueViewModel _issue;
        private BitmapImage _image;
        private bool _imageLoading;

        public AttachmentViewModel(IssueViewModel issue, Attachment attachment)
        {
            _issue = issue;
            Attachment = attachment;
        }

        public Attachment Attachment { get; private set; }

        public string FileName { get { return Attachment.Name; } }

        public string Caption { get { return Attachment.Caption; } }

        public bool ImageLoading
        {
            get { return _imageLoading; }
            private set
            {
                _imageLoading = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ImageLoading));
            }
        }

        /// <summary>
        /// The attached image, null until it is loaded
        /// </summary>
        public BitmapImage Image
        {
            get
            {
                // A failed load leaves _image null and ImageLoading false, so the next read of
                // Image starts a new attempt.
                if (_image == null && !ImageLoading)
                {
                    ImageLoading = true;
                    Task.Factory.StartNew(() => Attachment.Image).ContinueWith(t =>
                    {
                        // IsFaulted is checked first because reading Result of a faulted task
                        // rethrows its exception.
                        _image = t.IsFaulted ? null : t.Result;
                        ImageLoading = false;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Image));
                    });
                }
                return _image;
            }
        }
    }
}
