/*
 * Declares provider contracts for command start and end notices, title block updates, xref path
 * updates and switching document management on or off, plus the title block update types and the
 * publish formats.
 */
using System;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using Diag = System.Diagnostics;
using AcCm = Autodesk.AutoCAD.Windows;
using AcApDocMng = Autodesk.AutoCAD.ApplicationServices.DocumentCollection;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using ODMAManagedArx;

namespace ODMAManagedArx
{
    public interface ICommandHandlerProvider
    {
         void WillStart(string command);
         void Ended(string command);

    }
	public interface IDWGTitleblockUpdater
    {
        bool UpdateTitleblocks(string path, string odmaid, TBUpdateType updateType);
    }

    public interface IDmsOnOffProvider
    {
        bool DmsEnabled { get; set; }
        event EventHandler DmsStateChanged;
        bool CanChangeState { get; }
        bool GlobalDmsEnabled { get; }
        bool TemporaryDisabled { get; }
    }

    public enum TBUpdateType
    {
        /// <summary>
        /// UpdateDrawing is 1 and UpdateDMS is 2, so the default value 0 of a TBUpdateType names
        /// neither member.
        /// </summary>
        UpdateDrawing = 1,
        UpdateDMS = 2
    } 

    public interface IXrefPathUpdater
    {

        void UpdateXrefPaths(string path, bool readOnly);
    }

    public enum PublishFormat
    {
        DWF,
        PDF,
        DWFx
    };
}
