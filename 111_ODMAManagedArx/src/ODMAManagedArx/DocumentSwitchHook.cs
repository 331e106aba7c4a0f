/*
 * Replaces the Open File Location and Copy Full Path commands on each drawing tab of the ribbon's
 * document switch control with wrappers that act on the drawing's document-management location.
 * ReattachHook finds the tab items through reflection, sets their tooltip to that location, and
 * calls AttachCommand to store a wrapper in each command's backing field. Each wrapper keeps the
 * command it replaced. It uses the location from SheetSetProcessor when one exists and otherwise
 * hands the call to the replaced command, so tabs without a location keep the stock behaviour.
 */
using System;
using System.Windows.Input;
using System.Windows.Controls;
using ODMAManagedArx.MgdUtils;
using Autodesk.AutoCAD.ApplicationServices;

namespace ODMAManagedArx
{
    public class DocumentSwitchHook
    {
        /// <summary>
        /// The backing field is looked up on the item's base type by prefixing the member name with
        /// m, so OpenFileLocationCommand is written to mOpenFileLocationCommand. If the current
        /// command is already a wrapper, its stored original is taken instead, so calling this
        /// again on the same item replaces the wrapper rather than wrapping it a second time.
        /// </summary>
        internal static void AttachCommand(object obj, String memberName,
            OveloadCommandBase cmd)
        {
            ICommand oldCommand = Reflection.GetProperty(obj, memberName) as ICommand;
            if (oldCommand is OveloadCommandBase)
                oldCommand = ((OveloadCommandBase)oldCommand).OriginalCommand;
            cmd.OriginalCommand = oldCommand;
            var field = obj.GetType().BaseType.GetField("m" + memberName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            field.SetValue(obj, cmd);
        }
        public static void ReattachHook()
        {
            // Each lookup returns early when the palette set, its switch control or the tab
            // control is absent, so calling this before the ribbon exists does nothing.
            if (null == Autodesk.AutoCAD.Ribbon.RibbonServices.RibbonPaletteSet)
                return;
            var documentSwitchControl =
                Autodesk.AutoCAD.Ribbon.RibbonServices.RibbonPaletteSet.DocumentSwitchControl;
            if (documentSwitchControl == null)
                return;

            var docsTab = Reflection.GetField(documentSwitchControl, "tabDrawings") as TabControl;
            if (docsTab == null)
                return;

            foreach (var item in docsTab.Items)
            {
                // Items are matched by their full runtime type name rather than by a compile-time
                // type, and any other item is skipped.
                if (item.GetType().ToString() != "Autodesk.AutoCAD.ViewModel.DocumentSwitch.DrawingWindowData")
                    continue;
                var doc = Reflection.GetProperty(item, "Doc") as Document;
                // The tooltip is replaced only for saved, named drawings whose location is
                // non-empty, but the commands are attached to every matching item either way.
                if(null != doc && doc.IsNamedDrawing)
                {
                    var location = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(doc.Database.Filename);
                    if (!String.IsNullOrEmpty(location))
                        Reflection.SetProperty(item, "Tooltip", location);
                }
                AttachCommand(item, "OpenFileLocationCommand", new OpenFileLocationCommand{ DrawingWindowData = item });
                AttachCommand(item, "CopyFullFilePathCommand", new CopyFullPathCommand { DrawingWindowData = item });
            }
        }
    }

    public class OveloadCommandBase : ICommand
    {
        public ICommand OriginalCommand { get; set; }
        public Object DrawingWindowData { get; set; }

        /// <summary>
        /// The document is read again through reflection from the tab item on each access, so it
        /// reflects whatever the item currently holds.
        /// </summary>
        public Autodesk.AutoCAD.ApplicationServices.Document Document 
        {
            get
            {
                if (DrawingWindowData == null)
                    return null;
                return Reflection.GetProperty(DrawingWindowData, "Doc")
                        as Autodesk.AutoCAD.ApplicationServices.Document;
            }
        }
        public bool CanExecute(object parameter)
        {
            // With no original command, the wrapper reports that it can always run.
            return OriginalCommand == null ? true : OriginalCommand.CanExecute(parameter);
        }

        public event EventHandler CanExecuteChanged;

        public virtual void Execute(Object parameter)
        {
            if (OriginalCommand != null)
            OriginalCommand.Execute(parameter);
        }
    }
    public class OpenFileLocationCommand : OveloadCommandBase
    {
        public override void Execute(Object parameter)
        {
            if(null != Document && null != Document.Database)
            {
                var location = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(Document.Database.Filename);
                if(!String.IsNullOrEmpty(location))
                {
                    System.Diagnostics.Process.Start(location);
                    return;
                }
            }
            base.Execute(parameter);
        }
    }
    public class CopyFullPathCommand : OveloadCommandBase
    {
        public override void Execute(Object parameter)
        {
            if (null != Document && null != Document.Database)
            {
                var location = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(Document.Database.Filename);
                try
                {
                    if (!String.IsNullOrEmpty(location))
                    {
                        System.Windows.Clipboard.SetText(location);
                        return;
                    }
                }
                catch(Exception) // failed to set text to clipboard for any reason, switch to default behavior
                {
                }
            }
            base.Execute(parameter);
        }
    }
}
