/*
 * Wizard page that edits two lists of schedule lines, processing and upload, which are the very
 * collections of the ConfigurationWizardViewModel passed in, so changes here show up in that
 * object. The add and modify commands raise OpenDialog through DoModal with a separate
 * ScheduleLineViewModel. Only if the dialog commits does a callback append the new line or copy
 * the edited Model back into the original line. The delete commands remove the selected line at
 * once, and the page always reports itself valid.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using System;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using System.Windows.Input;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class ProcessingSchedulePageViewModel : WizardPageViewModelBase, IModalDialogOpener
    {
        #region data init

        public ProcessingSchedulePageViewModel(ConfigurationWizardViewModel data, int pageNumber)
            : base(pageNumber)
        {
            

            AddProcessingScheduleCommand          = new RelayCommand(OnAddProcessingSchedule);
            ModifyProcessingScheduleCommand          = new RelayCommand(OnModifyProcessingSchedule);
            DeleteProcessingScheduleCommand       = new RelayCommand(DeleteProcessingSchedule);

            AddUploadScheduleCommand              = new RelayCommand(OnAddUploadSchedule);
            ModifyUploadScheduleCommand              = new RelayCommand(OnModifyUploadSchedule);
            DeleteUploadScheduleCommand           = new RelayCommand(DeleteUploadSchedule);


            UploadScheduleLines = data.UploadScheduleLines;
            ProcessingScheduleLines = data.ProcessingScheduleLines;

            NewScheduleFactory = data.NewScheduleFactory;

            // The command handlers read these selection properties' Value, so they are set up here
            // with no extra action on change.
            PropertyWithNotification.InitOn(() => SelectedUploadScheduleViewModel, () => { });
            PropertyWithNotification.InitOn(() => SelectedProcessingScheduleViewModel, () => { });
        }

        /// <summary>
        /// Supplies the default ScheduledRuns for each newly added line.
        /// </summary>
        public Func<ScheduledRuns> NewScheduleFactory { get; private set; }
        public ObservableCollection<ScheduleLineViewModel> ProcessingScheduleLines { get; private set; }
        public ObservableCollection<ScheduleLineViewModel> UploadScheduleLines { get; private set; }

        public PropertyWithNotification<ScheduleLineViewModel> SelectedProcessingScheduleViewModel { get; set; }
        public PropertyWithNotification<ScheduleLineViewModel> SelectedUploadScheduleViewModel { get; set; }

        public ICommand AddProcessingScheduleCommand { get; private set; }
        public ICommand ModifyProcessingScheduleCommand { get; private set; }
        public ICommand DeleteProcessingScheduleCommand { get; private set; }

        public ICommand AddUploadScheduleCommand { get; private set; }
        public ICommand ModifyUploadScheduleCommand { get; private set; }
        public ICommand DeleteUploadScheduleCommand { get; private set; }
        #endregion

        public override string DisplayName
        {
            get { return Strings.PageDisplayName_ScheduledJobs; }
        }

        public override bool IsValid()
        {
            return true;
        }

        void OnAddProcessingSchedule()
        {
            // The dialog edits a line that is not yet in the list; it is added only on commit, so
            // cancelling leaves the list unchanged.
            this.DoModal(OpenDialog, new ScheduleLineViewModel(NewScheduleFactory()), OnNewProcessingSchedule);    
        }
        void OnModifyProcessingSchedule()
        {
            if (SelectedProcessingScheduleViewModel.Value != null)
            {
                int myIndex;
                // The index is captured before the dialog opens, and the dialog edits a copy of
                // the selected line, so the original changes only on commit.
                if ((myIndex = ProcessingScheduleLines.IndexOf(SelectedProcessingScheduleViewModel.Value)) != -1)
                {
                    // On commit the captured index locates the line to overwrite.
                    this.DoModal(OpenDialog, new ScheduleLineViewModel(SelectedProcessingScheduleViewModel.Value), vm=> OnModifiedProcessingSchedule(myIndex, vm));    
                }
            }  
        }

        void OnAddUploadSchedule()
        {
            // As with processing lines, the new line enters the list only on commit.
            this.DoModal(OpenDialog, new ScheduleLineViewModel(NewScheduleFactory()),OnNewUploadSchedule);
        }

        void OnModifyUploadSchedule()
        {
            if (SelectedUploadScheduleViewModel.Value != null)
            {
                int myIndex;
                if ((myIndex = UploadScheduleLines.IndexOf(SelectedUploadScheduleViewModel.Value)) != -1)
                {
                    // Same copy-then-commit pattern as the processing list, using the index
                    // captured above.
                    this.DoModal(OpenDialog, new ScheduleLineViewModel(SelectedUploadScheduleViewModel.Value), vm=> OnModifiedUploadSchedule(myIndex, vm));    
                }
            }
        }

        void OnNewProcessingSchedule(ScheduleLineViewModel slvm)
        {
            ProcessingScheduleLines.Add(slvm);
        }
        void OnModifiedProcessingSchedule(int i, ScheduleLineViewModel slvm)
        {
            // Assigning Model overwrites the existing line's values in place, so the collection
            // keeps the same object.
            ProcessingScheduleLines[i].Model = slvm.Model;
        }

        void DeleteProcessingSchedule()
        {
            // With nothing selected, delete does nothing.
            if (SelectedProcessingScheduleViewModel.Value != null)
                ProcessingScheduleLines.Remove(SelectedProcessingScheduleViewModel.Value);
        }
        
        void DeleteUploadSchedule()
        {
            if (SelectedUploadScheduleViewModel.Value != null)
                UploadScheduleLines.Remove(SelectedUploadScheduleViewModel.Value);
        }

        void OnNewUploadSchedule(ScheduleLineViewModel slvm)
        {
            UploadScheduleLines.Add(slvm);
        }
        void OnModifiedUploadSchedule(int i, ScheduleLineViewModel slvm)
        {
            // Updates the existing upload line in place, as for processing lines.
            UploadScheduleLines[i].Model = slvm.Model;
        }
        
        

        /// <summary>
        /// DoModal raises this; if nothing subscribes, add and modify do nothing.
        /// </summary>
        public event EventHandler<OpenDialogEventArgs> OpenDialog;
    }
}
