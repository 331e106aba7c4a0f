using System;
using System.Windows.Input;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Command id of a wpf command for the command observer.
	/// </summary>
	public enum CommandId
	{
		/// <summary>
		/// Unknown
		/// </summary>
		Unknown,
		/// <summary>
		/// Package/PWI definition setup
		/// </summary>
		PackageDefinitionSetup,
		/// <summary>
		/// Select package definition
		/// </summary>
		SelectPwdi,
		/// <summary>
		/// Find in definiton overview
		/// </summary>
		FindInDefinition,
		/// <summary>
		/// Open/Edit package definition for editing
		/// </summary>
		EditPackageDefinition,
		/// <summary>
		/// Export package definition
		/// </summary>
		ExportPackageDefinition,
		/// <summary>
		/// Load a package definition from file for editing
		/// </summary>
		LoadPackageDefinition,
		/// <summary>
		/// Close the definition in editor
		/// </summary>
		ClosePackageDefinition,
		/// <summary>
		/// Generate package definition
		/// </summary>
		GeneratePackageDefinition,
		/// <summary>
		/// Save package definition in a file. Prompt for a file path.
		/// </summary>
		SavePackageDefinition,
		/// <summary>
		/// Save package definition to location
		/// </summary>
		StorePackageDefinition,
		/// <summary>
		/// Instantiate a new package definition form a reference
		/// </summary>
		InstantiatePackageDefinition,
		/// <summary>
		/// Instantiate a package definition from a project definition
		/// </summary>
		InstantiateFromProject,
		/// <summary>
		/// Instantiate a package definition from a sub package definition
		/// </summary>
		InstantiateFromPackage,
		/// <summary>
		/// Insert a sub package definition
		/// </summary>
		InsertSubPackageDefinition,
		/// <summary>
		/// Commands triggered through the type selection of new clasification system margin buttons
		/// </summary>
		StartNewItemCommand,
		/// <summary>
		/// Undo last change
		/// </summary>
		UndoCommand,
		/// <summary>
		/// Redo last change
		/// </summary>
		RedoCommand,

		/// <summary>
		/// Standard filters
		/// </summary>
		Filter,
		/// <summary>
		/// File properties exclusion filter commands
		/// </summary>
		FilterAttributes,
		/// <summary>
		/// Save file properties exclusion filter
		/// </summary>
		SaveAttributeFilter,
		/// <summary>
		/// Load file properties exclusion filter
		/// </summary>
		LoadAttributeFilter,
		/// <summary>
		/// Generic removal command
		/// </summary>
		RemoveCommand,
		/// <summary>
		/// Order asc all definitions
		/// </summary>
		OrderAsc,
		/// <summary>
		/// Order desc all definitions
		/// </summary>
		OrderDesc,

		/// <summary>
		/// Application help
		/// </summary>
		Help,
		/// <summary>
		/// Online help for this application
		/// </summary>
		OnlineHelp,
		/// <summary>
		/// About dialog
		/// </summary>
		About,
		/// <summary>
		/// Online forums
		/// </summary>
		Forum,
		/// <summary>
		/// Submit problem report
		/// </summary>
		SubmitProblemReport,

		/// <summary>
		/// Teardown transient data
		/// </summary>
		ResetTransientData,

		/// <summary>
		/// Ok button in dialog
		/// </summary>
		DialogOk,
		/// <summary>
		/// Cancel button in dialog
		/// </summary>
		DialogCancel,

		/// <summary>
		/// Select the configuration XML file
		/// </summary>
		SelectConfiguration,

		/// <summary>
		/// Select/Change active branch of project or package definition
		/// </summary>
		SelectBranch,

		/// <summary>
		/// Command to change selection of clearence report data
		/// </summary>
		SelectedClearenceData,

		/// <summary>
		/// Increase button to adjust maximum
		/// </summary>
		IncreaseMaxButton,
		/// <summary>
		/// Decrease button to adjust maximum
		/// </summary>
		DecreaseMaxButton,
		/// <summary>
		/// Command to create a new tila composite type
		/// </summary>
		NewTilaCompositeType,
		/// <summary>
		/// Delete a composite type
		/// </summary>
		DeleteTilaCompositeType,
		/// <summary>
		/// Export composite types to file
		/// </summary>
		ExportTilaCompositeTypeToFile,
		/// <summary>
		/// Import composite types from XML file
		/// </summary>
		ImportTilaCompositeTypeToFile,
		/// <summary>
		/// Find stuff on map pane
		/// </summary>
		FindOnMap,
		/// <summary>
		/// Command to edit/add a row in DGNLIB configuration
		/// </summary>
		EditDgnLib,
		/// <summary>
		/// Command to add a row in DGNLIB configuration
		/// </summary>
		AddDgnLib,
		/// <summary>
		/// Command to edit/add a row in resource configuration
		/// </summary>
		EditResource,
		/// <summary>
		/// Command to add a row in resource configuration
		/// </summary>
		AddResource,
		/// <summary>
		/// Command to edit/add a row in DGN configuration
		/// </summary>
		EditWorkingSet,
		/// <summary>
		/// Command to add a row in DGN configuration
		/// </summary>
		AddWorkingSet,
		/// <summary>
		/// Command to edit/add a row in file location configuration
		/// </summary>
		EditLocation,
		/// <summary>
		/// Command to add a row in file location configuration
		/// </summary>
		AddLocation,
		/// <summary>
		/// Command to edit/add a row in logging level configuration
		/// </summary>
		EditLog,
		/// <summary>
		/// Command to add a row in logging level configuration
		/// </summary>
		AddLog,
		/// <summary>
		/// Command start dataset context transaction from TILA report view.
		/// </summary>
		StartDataSetContext,
		/// <summary>
		/// Debug command of TILA report browser
		/// </summary>
		DebugTilaReportBrowser,
		/// <summary>
		/// Set input selection as reference sheet set
		/// </summary>
		SetReferenceSheets,
		/// <summary>
		/// Run external process
		/// </summary>
		RunExternalProcess,
	}

	/// <summary>
	/// Command started observer
	/// </summary>
	public interface ICommandObserver
	{
		/// <summary>
		/// Starting determination to avoid undesired start of command 
		/// </summary>
		/// <remarks>
		/// Returns false to avoid execution of command.
		/// </remarks>
		/// <param name="sender">ObservableCommand declaring the observer functions.</param>
		/// <param name="parameter">ObservableCommand invocation parameter.</param>
		bool WillStart(object sender, object parameter);
		/// <summary>
		/// Notify command was started
		/// </summary>
		/// <param name="sender">ObservableCommand declaring the observer functions.</param>
		/// <param name="parameter">ObservableCommand invocation parameter.</param>
		void Started(object sender, object parameter);
		/// <summary>
		/// Notify command was ended
		/// </summary>
		/// <param name="sender">ObservableCommand declaring the observer functions.</param>
		/// <param name="parameter">ObservableCommand invocation parameter.</param>
		void Ended(object sender, object parameter);
		/// <summary>
		/// Query for advanced can execute decision
		/// </summary>
		/// <param name="sender">ObservableCommand declaring the observer functions.</param>
		/// <param name="parameter">ObservableCommand invocation parameter.</param>
		bool? CanExecute(object sender, object parameter);
	}
	
	/// <summary>
	/// Command observing commands
	/// </summary>
	public class ObservableCommand : ICommand
	{
		/// <summary>
		/// Determine if command can execute
		/// </summary>
		private readonly Predicate<object> _canExecute;

		/// <summary>
		/// Action that shall be executed
		/// </summary>
		private readonly Action<object> _execute;

        /// <summary>
        /// Passed parameter of command
        /// </summary>
        public object Paramater;

		/// <summary>
		/// Command id of command
		/// </summary>
		public CommandId CommandId { get; private set; }

		/// <summary>
		/// Command observer for all RelayCommands
		/// </summary>
		public static ICommandObserver Observer;

		/// <summary>
		/// Constructor of ObservableCommand
		/// </summary>
		/// <param name="canExecute">Determine if command can execute</param>
		/// <param name="execute">Action that shall be executed</param>
		/// <param name="parameter">Apply a parameter</param>
		/// <param name="cmdId">command identity</param>
		public ObservableCommand(Predicate<object> canExecute, Action<object> execute, object parameter = null, CommandId cmdId = CommandId.Unknown)
		{
			this._canExecute = canExecute;
			this._execute = execute;
			this.Paramater = parameter;
            this.CommandId = cmdId;
		}

		/// <summary>
		/// Execute command
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual void Execute(object parameter)
		{
			if (Observer != null && !Observer.WillStart(this, parameter))
				return;

			this._execute.Invoke(parameter);
			Observer?.Ended(this, parameter);
		}

		/// <summary>
		/// Determines if the command can execute
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual bool CanExecute(object parameter)
		{
			if (parameter == null) parameter = Paramater;    // fallback to registered paramater
			if (Observer != null)
			{
				var returnState = Observer.CanExecute(this, parameter);
				if (returnState != null) return returnState.Value;
            }

            return this._canExecute.Invoke(parameter);
		}

		// using CommandManager.RequerySuggested fails to update toolbar buttons and menu entries
		public event EventHandler CanExecuteChanged;

		/// <summary>
		/// Explicitly raise the CanExecuteChanged
		/// </summary>
		public void RaiseCanExecuteChanged()
		{
			CanExecuteChanged?.Invoke(this, new EventArgs());
		}
	}
}
