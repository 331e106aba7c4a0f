/*
 * Defines the command ids and an observer contract consulted around an ObservableCommand.
 * CanExecute returns a nullable bool, WillStart returns a bool, and Ended is called afterwards.
 * The observer can also supply an editor window, add context menu items and list printers.
 */
using System.Collections.Generic;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;

namespace PwdiProjectPresentation
{
    /// <summary>
    /// Unknown is fixed at 0, so a default CommandId is Unknown. The other members number upward
    /// from 1 in declaration order, so inserting a member shifts every later value.
    /// </summary>
    public enum CommandId
    {
        //special for special cases
        Unknown = 0,

        Open,
        CreateLocalCopy,
        OpenReadOnly,
        Add,
        Delete,
        Rename,
        Reload,
        ReloadAll,
        BindToFileSystem,
        Synchronise,
        Associate,
        CreateItem,
        CreateFolder,
        CreateComponent,
        CreateLocation,
        CreateZone,
        CreateLevel,
        CreateAsset,
        Create,
        BindTo,
        Export,
        Edit,
        Import,
        ImportSystem,
        ImportComponentType,
        Save,
        SaveAs,
        Properties,
        ShowInExplorer,
		AssingnConnectedProject,
        Unlock,
        SetAsActiveVersion,
        ManageLinksVersions
    }

    public interface ICommandObserver
    {
        bool? CanExecute(ObservableCommand command, object parameter);
        bool WillStart(ObservableCommand command, object parameter);
        void Ended(ObservableCommand command, object parameter);
        Window GetCustomEditor(object editable);
        void AddCustomItemsToMenu(NamedObject obj, List<ContextMenuItem> items);
        List<string> SupportedPrinters { get; }
    }
}
