/*
 * Base view model for one wizard page. It gives the page a numeric id, display names and two
 * change-notifying flags, visited and current, plus overridable hooks for validity, for confirming
 * a move forward and for entering the page.
 */
using System;
using System.ComponentModel;
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    public abstract class WizardPageViewModelBase : INotifyPropertyChanged
    {
        private bool m_isCurrentPage;
        private bool m_isVisited;

        protected WizardPageViewModelBase(int pageNumber)
        {
            // The page number is kept only as its string form, in PageId.
            PageId = pageNumber.ToString();
            AboveDashVisibility = Visibility.Visible;
        }

        public abstract string DisplayName { get; }

        public virtual string LongDisplayName { get { return DisplayName; } }

        public string PageId { get; private set; }

        /// <summary>
        /// Unlike the two flags below, changes to this property raise no PropertyChanged.
        /// </summary>
        public Visibility AboveDashVisibility { get; set; }

        public bool IsVisited
        {
            get { return m_isVisited; }
            set
            {
                if (value == m_isVisited) return;
                m_isVisited = value;
                OnPropertyChanged("IsVisited");
            }
        }

        public bool IsCurrentPage
        {
            get { return m_isCurrentPage; }
            set
            {
                if (value == m_isCurrentPage) return;
                m_isCurrentPage = value;
                OnPropertyChanged("IsCurrentPage");
            }
        }

        public abstract bool IsValid();

        /// <summary>
        /// By default every move forward is allowed and OnEnterPage does nothing; subclasses
        /// override either one to add checks or set-up.
        /// </summary>
        public virtual bool ConfirmMoveNextPage()
        {
            return true;
        }

        public virtual void OnEnterPage()
        {
        }

        /// <summary>
        /// Raised with the page view model as sender; the flags raise it only when their value
        /// actually changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(String propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
