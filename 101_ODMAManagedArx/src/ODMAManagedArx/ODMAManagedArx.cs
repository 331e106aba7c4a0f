using System;
using System.Linq;
using System.Security.Cryptography;
using System.Resources;
using System.Windows.Forms;
using System.Windows;

namespace ODMAManagedArx
{
    /// <summary>
    /// Provider of the command events that descends form ACadApplication.DocumentManager.
    /// The idea is to provide notification only for the CommandLine commands, not for the menu or toolbar commands.
    /// </summary>
    public interface ICommandHandlerProvider
    {
        void WillStart(string command);
        void Ended(string command);
    }


    /// <summary>
    /// Callable outside IDWG, and because defined here can be implemented in DMS-1
    /// </summary>
    public interface IDWGTitleblockUpdater
    {
        bool UpdateTitleblocks(string path, string odmaid, TBUpdateType updateType);
    }

    /// <summary>
    /// Provide the ability to turn on or off DMS
    /// </summary>
    public interface IDmsOnOffProvider
    {
        bool DmsEnabled { get;set;}
        bool CanChangeState { get; }
        bool GlobalDmsEnabled { get; }
        /// <summary>
        /// Set when dmsEnabled was set to false temporarily by command.
        /// </summary>
        bool TemporaryDisabled { get; }

        /// <summary>
        /// Should inform the command infrastructure to re-read the commands from the menu files
        /// </summary>
        event EventHandler DmsStateChanged;
    }

    /// <summary>
    /// IDWG 35 functionality: allow to update external reference file paths
    /// </summary>
    public interface IXrefPathUpdater
    {
        /// <summary>
        /// Update xref ODMA names to local file names using ODMAGetXrefPath
        /// </summary>
        void UpdateXrefPaths(string path, bool readOnly);
    }

    public enum PublishFormat
    {
        DWF = 0,
        PDF = 1,
        DWFx = 2,
    }

    public enum TBUpdateType
    {
        UpdateDrawing = 1,
        UpdateDMS = 2,
    }
}
