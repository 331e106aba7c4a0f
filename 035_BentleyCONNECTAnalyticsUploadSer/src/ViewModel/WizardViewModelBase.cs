/*
 * Base wizard that drives a dialog through a lazily created, fixed list of pages. The Pages
 * property calls CreatePages once, and subclasses must call Initialize afterwards to select the
 * first page. Next and Previous move CurrentPage, whose setter keeps the current and visited flags
 * of every page in step. Next on the last page calls CommitChanges and, if it succeeds, raises
 * RequestClose with true; Cancel raises it with false.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
    {
    public abstract class WizardViewModelBase : IDialogContentViewModel, INotifyPropertyChanged
        {
        private RelayCommand m_cancelCommand;
        private WizardPageViewModelBase m_currentPage;
        private RelayCommand m_moveNextCommand;
        private RelayCommand m_movePreviousCommand;
        private ReadOnlyCollection<WizardPageViewModelBase> m_pages;

        /// <summary>
        /// Called once, from the Pages getter; the list it returns is cached for the life of the
        /// wizard.
        /// </summary>
        protected abstract ReadOnlyCollection<WizardPageViewModelBase> CreatePages (ref int nextPageNumber);

        /// <summary>
        /// Needs at least one page, or Pages[0] throws. Only the first page has its above-dash
        /// visibility collapsed.
        /// </summary>
        protected void Initialize ()
            {
            CurrentPage = Pages [0];
            Pages.First ().AboveDashVisibility = Visibility.Collapsed;
            }


        public ICommand CancelCommand
            {
            get { return m_cancelCommand ?? (m_cancelCommand =
            new RelayCommand (() => OnRequestClose (false))); }
            }

        public ICommand MovePreviousCommand
            {
            get
                {
                return m_movePreviousCommand ?? (m_movePreviousCommand =
                    new RelayCommand (
                        MoveToPreviousPage,
                        () => CanMoveToPreviousPage));
                }
            }
        /// <summary>
        /// False when CurrentPage is null or not in Pages, because IndexOf then returns -1.
        /// </summary>
        private bool CanMoveToPreviousPage { get { return 0 < CurrentPageIndex; } }

        public ICommand MoveNextCommand
            {
            get
                {
                return m_moveNextCommand ?? (m_moveNextCommand =
                    new RelayCommand (
                        MoveToNextPage,
                        () => CanMoveToNextPage));
                }
            }

        /// <summary>
        /// The Next command is enabled only while the current page reports itself valid.
        /// </summary>
        private bool CanMoveToNextPage { get { return CurrentPage != null && CurrentPage.IsValid(); } }
        
        public WizardPageViewModelBase CurrentPage
            {
            get { return m_currentPage; }
            // Assigning the same page again does nothing. Otherwise the old page loses
            // IsCurrentPage, the new page gains it and gets OnEnterPage, and the pages are marked
            // visited up to and including the current one. With four pages and index 2 current,
            // pages 0 to 2 are visited and page 3 is not; moving back to 1 then clears page 2's
            // flag.
            private set
                {
                if (value == m_currentPage) return;
                if (null != m_currentPage)
                    m_currentPage.IsCurrentPage = false;

                m_currentPage = value;

                if (null != m_currentPage)
                    {
                    m_currentPage.IsCurrentPage = true;
                    m_currentPage.OnEnterPage();
                    var isVisiting = true;
                    foreach (var page in Pages)
                        {
                        page.IsVisited =  isVisiting;
                        if (page.IsCurrentPage) isVisiting = false;
                        }
                    
                    }

                OnPropertyChanged ("CurrentPage");
                // IsOnLastPage is derived from CurrentPage, so it is announced along with it.
                OnPropertyChanged ("IsOnLastPage");
                }
            }

        /// <summary>
        /// Hook for the final Next; returning false keeps the wizard open on the last page.
        /// </summary>
        protected virtual bool CommitChanges ()
            {
            return true;
            }

        public bool IsOnLastPage
            {
            get { return CurrentPageIndex == (Pages.Count - 1); }
            }

        public ReadOnlyCollection<WizardPageViewModelBase> Pages
            {
            get
                {
                int nextPageNumber = 1;	//this one-based value is passed by reference and the pages reset it as they are created.
                return m_pages ?? (m_pages = CreatePages(ref nextPageNumber));
                }
            }

        private void MoveToPreviousPage ()
            {
            if (CanMoveToPreviousPage)
                CurrentPage = Pages [CurrentPageIndex - 1];
            }

        private void MoveToNextPage ()
            {
            // The page can refuse the move through ConfirmMoveNextPage even when it is valid.
            if (CanMoveToNextPage && CurrentPage.ConfirmMoveNextPage())
                {
                // Before the last page this just advances; on the last page it commits and closes
                // with true.
                if (CurrentPageIndex < (Pages.Count - 1))
                    CurrentPage = Pages [CurrentPageIndex + 1];
                else if (CommitChanges ())
                    OnRequestClose (true);
                }
            }

        /// <summary>
        /// Worked out from the position of CurrentPage in Pages on each read, not stored
        /// separately.
        /// </summary>
        private int CurrentPageIndex
            {
            get
                {
                return Pages.IndexOf (CurrentPage);
                }
            }

        #region IDialogContentViewModel Members

        public event EventHandler<RequestCloseEventArgs> RequestClose;
        
        /// <summary>
        /// Same pattern as OnPropertyChanged: the handler is copied first, and with no subscriber
        /// nothing happens.
        /// </summary>
        private void OnRequestClose (bool dialogResult)
            {
            var handler = RequestClose;
            if (handler != null)
                {
                var e = new RequestCloseEventArgs (dialogResult);
                handler (this, e);
                }
            }

        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        private void OnPropertyChanged (string propertyName)
            {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                {
                var e = new PropertyChangedEventArgs (propertyName);
                handler (this, e);
                }
            }

        #endregion
        }
    }
