/*
 * Replaces the "open file location" and "copy full path" commands on AutoCAD's drawing-tab items
 * with versions that use the drawing's DMS location, and fall back to the replaced command when
 * there is none. ReattachHook reaches the document-switch tab control through reflection. For each
 * drawing item it sets the tooltip to the DMS location, then calls AttachCommand to swap in new
 * command objects. AttachCommand stores the replaced command in OriginalCommand.
 * OveloadCommandBase passes CanExecute and Execute to that stored command, and the two subclasses
 * call base.Execute only when the DMS route gives nothing.
 */
namespace ODMAManagedArx
{
    using System;
    using System.Diagnostics;
    using System.Reflection;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using AcMgd = Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.Runtime;
    using Autodesk.AutoCAD.Ribbon;
    using Autodesk.AutoCAD.UserControls;
    using Autodesk.Windows;
    using ODMAManagedArx.MgdUtils;

    public class DocumentSwitchHook
    {
        /// <summary>
        /// Attaches the overload command to the existing command under the given win name
        /// </summary>
        internal static void AttachCommand(object obj, string memberName, OveloadCommandBase cmd)
        {
            // The current command is read through the public property, but the replacement is
            // written to a non-public field named "m" plus memberName, e.g.
            // "mOpenFileLocationCommand".
            ICommand oldCommand = Reflection.GetProperty (obj, memberName) as ICommand;

            // Without this unwrap, a second hook would wrap the first one, and the chain would
            // grow on every re-attach.
            if (oldCommand is OveloadCommandBase)
            {
                //if someone tries to do ping-pong between hooking and unhooking,
                //then reuse the original command which is stored inside already attached hook
                oldCommand = (oldCommand as OveloadCommandBase).OriginalCommand;
            }
            cmd.OriginalCommand = oldCommand;

            // The field is looked up only on the item's direct base type; if no such field exists,
            // f is null and SetValue throws.
            System.Reflection.FieldInfo f = obj.GetType().BaseType.GetField("m" + memberName,
                        BindingFlags.NonPublic | BindingFlags.Instance);
            f.SetValue(obj, cmd);
        }

        /// <summary>
        /// Reattaches the commands
        /// </summary>
        public static void ReattachHook()
        {
            // Returns quietly while the ribbon palette set, its document-switch control or the
            // "tabDrawings" field is absent; the next activation tries again.
            if (null == RibbonServices.RibbonPaletteSet)
            {
                return;
            }

            DocumentSwitchControl docSwitch = RibbonServices.RibbonPaletteSet.DocumentSwitchControl;
            if (docSwitch == null)
                return;

            TabControl tabDocuments = Reflection.GetField(docSwitch, "tabDrawings") as TabControl;
            if (tabDocuments == null)
                return;

            foreach (var item in tabDocuments.Items)
            {
                // Items are matched by full type-name string, and any other item type in the tab
                // control is skipped.
                if ("Autodesk.AutoCAD.ViewModel.DocumentSwitch.DrawingWindowData" == item.GetType().ToString())
                {
                    AcMgd.Document doc = Reflection.GetProperty (item, "Doc") as AcMgd.Document;
                    if (null != doc)
                    {
                        // The tooltip is replaced only for named drawings whose lookup gives a
                        // non-empty location; other tabs keep their default tooltip.
                        if (doc.IsNamedDrawing)
                        {
                            string FileDMSLocation = SheetSetProcessor.GetFileDMSLocation(doc.Database.Filename);
                            if (!string.IsNullOrEmpty(FileDMSLocation))
                            {
                                Reflection.SetProperty (item, "Tooltip", FileDMSLocation);
                            }
                        }
                    }
                    // Fresh command objects are attached on every call; the unwrap in
                    // AttachCommand keeps OriginalCommand pointing at the native command.
                    AttachCommand (item, "OpenFileLocationCommand" , new OpenFileLocationCommand() {
                        DrawingWindowData = item });
                    AttachCommand (item, "CopyFullFilePathCommand" , new CopyFullPathCommand() {
                        DrawingWindowData = item });
                }
            }
        }
    }

    public class OveloadCommandBase : ICommand
    {
        public ICommand OriginalCommand
        {
            get;
            set;
        }

        public object DrawingWindowData
        {
            get;
            set;
        }

        /// <summary>
        /// Re-read from the item's "Doc" property on each access, so it is null when
        /// DrawingWindowData is unset.
        /// </summary>
        public AcMgd.Document Document
        {
            get { return DrawingWindowData != null
                ? Reflection.GetProperty(DrawingWindowData, "Doc") as AcMgd.Document
                : null; }
        }

        public bool CanExecute(object parameter)
        {
            // With no original command, CanExecute returns true.
            return OriginalCommand == null || OriginalCommand.CanExecute(parameter);
        }

        public event EventHandler CanExecuteChanged;

        public virtual void Execute (object parameter)
        {
            if ( OriginalCommand != null)
                OriginalCommand.Execute(parameter);
        }
    }

    public class OpenFileLocationCommand : OveloadCommandBase
    {
        public override void Execute(object parameter)
        {
            if (null != Document &&
                null != Document.Database)
            {
                string DMSLocation = SheetSetProcessor.GetFileDMSLocation (Document.Database.Filename);
                if ( !string.IsNullOrEmpty(DMSLocation))
                {
                    // The location string is handed to the shell to open, and the return skips the
                    // native command.
                    Process.Start(DMSLocation);
                    return;
                }
            }

            base.Execute(parameter);
        }
    }

    public class CopyFullPathCommand : OveloadCommandBase
    {
        public override void Execute(object parameter)
        {
            if (null != Document &&
                null != Document.Database)
            {
                string DMSLocation = SheetSetProcessor.GetFileDMSLocation(Document.Database.Filename);

                // A failure while setting the clipboard is swallowed, and control falls through to
                // base.Execute, so the native copy still runs.
                try
                {
                    if (!string.IsNullOrEmpty(DMSLocation))
                    {
                        System.Windows.Clipboard.SetText(DMSLocation);
                        return;
                    }
                }
                catch (System.Exception)
                {
                }
            }

            base.Execute(parameter);
        }
    }
}
