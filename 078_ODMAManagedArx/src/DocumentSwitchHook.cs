/*
 * Reaches into AutoCAD's drawing-tab control through reflection to show each named drawing's
 * document-management location as its tab tooltip. It also swaps each tab's "open file location"
 * and "copy full path" commands for versions that use that location. ReattachHook walks the items
 * of the private tabDrawings control. AttachCommand wraps each tab's existing command and keeps
 * the original, so the wrapper falls back to it when no location is found. Running the hook again
 * does not nest wrappers, because an existing wrapper is unwrapped to its original first.
 */
using System;
using System.Reflection;
using System.Diagnostics;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows;

using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;

namespace ODMAManagedArx 
{
    public class DocumentSwitchHook
    {
        /// <summary>
        /// Reads a non-public instance field by name through InvokeMember.
        /// </summary>
        internal static object GetField(object obj, string fieldName)
        {
            return obj.GetType().InvokeMember(fieldName, BindingFlags.Instance | BindingFlags.GetField | BindingFlags.NonPublic, null, obj, new object[0]);
        }
        
        internal static object SetField(object obj, string fieldName, object value)
        {
            return obj.GetType().InvokeMember(fieldName, BindingFlags.Instance | BindingFlags.SetField | BindingFlags.NonPublic, null, obj, new object[] { value });
        }
        
        /// <summary>
        /// Type.GetProperty with only a name finds public properties only.
        /// </summary>
        internal static object GetProperty(object obj, string propertyName)
        {
            PropertyInfo pi = obj.GetType().GetProperty(propertyName);
            return pi.GetValue(obj, null);
        }
        
        internal static void SetProperty(object obj, string propertyName, object value)
        {
            PropertyInfo pi = obj.GetType().GetProperty(propertyName);
            pi.SetValue(obj, value, null);
        }
        
        /// <summary>
        /// Writes the wrapper straight into the field named "m" plus the member name on the
        /// object's direct base type rather than through the property. Example:
        /// "OpenFileLocationCommand" becomes the field "mOpenFileLocationCommand".
        /// </summary>
        internal static void AttachCommand(object obj, string memberName, OveloadCommandBase cmd)
        {
            ICommand oldCmd = GetProperty(obj, memberName) as ICommand;
            if(oldCmd is OveloadCommandBase)
                oldCmd = ((OveloadCommandBase)oldCmd).OriginalCommand;
            cmd.OriginalCommand = oldCmd;

            FieldInfo memberField = obj.GetType().BaseType.GetField("m"+memberName ,BindingFlags.NonPublic | BindingFlags.Instance);
            memberField.SetValue(obj, cmd);

        }
        
        public static void ReattachHook()
        {
            // Returns quietly when the ribbon palette set, the switch control or its tab control
            // is absent.
            if (null == RibbonServices.RibbonPaletteSet)
                return;
            Autodesk.AutoCAD.UserControls.DocumentSwitchControl dsctl = RibbonServices.RibbonPaletteSet.DocumentSwitchControl;
            if (dsctl == null)
                return;
            TabControl tabctl = GetField(dsctl, "tabDrawings") as TabControl;
            if (tabctl == null)
                return;
            for (int i = 0; i < tabctl.Items.Count; ++i)
            {
                object tabitem = tabctl.Items[i];
                // Only items whose runtime type name matches exactly are processed.
                if (tabitem.GetType().ToString() == "Autodesk.AutoCAD.ViewModel.DocumentSwitch.DrawingWindowData")
                {
                    Document doc = GetProperty(tabitem, "Doc") as Document;
                    // Unnamed drawings keep their default tooltip but still get the wrapped
                    // commands; an empty location also leaves the tooltip as it is.
                    if(null != doc && doc.IsNamedDrawing)
                    {
                        string tooltip = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(doc.Database.Filename);
                        if (!String.IsNullOrEmpty(tooltip))
                        {
                            SetProperty(tabitem, "Tooltip", tooltip);
                        }
                    }

                    AttachCommand(tabitem, "OpenFileLocationCommand", new OpenFileLocationCommand() { DrawingWindowData = tabitem });
                    AttachCommand(tabitem, "CopyFullFilePathCommand", new CopyFullPathCommand() { DrawingWindowData = tabitem });
                }
            }
        }

 }

    /// <summary>
    /// With no OriginalCommand, CanExecute returns true and Execute does nothing. Document is
    /// looked up again on each access through the tab data's "Doc" property.
    /// </summary>
    public class OveloadCommandBase : ICommand
    {

        public ICommand OriginalCommand { get; set; }
        public object DrawingWindowData { get; set; }
        public Document Document
        {
            get
            {
                if(this.DrawingWindowData != null)
                    return DocumentSwitchHook.GetProperty(this.DrawingWindowData, "Doc") as Document;
                return null;
            }
        }

        public bool CanExecute(object parameter)
        {
            return (null == this.OriginalCommand || this.OriginalCommand.CanExecute(parameter));
        }

        public event EventHandler CanExecuteChanged;

        public virtual void Execute(object parameter)
        {
            if (this.OriginalCommand != null)
                this.OriginalCommand.Execute(parameter);
            return;
        }
    }
    
    /// <summary>
    /// Opens the location with Process.Start. It falls back to the original command when there is
    /// no document or database, or the location is empty.
    /// </summary>
    public class OpenFileLocationCommand : OveloadCommandBase
    {
        public override void Execute(object parameter)
        {
            if (null != this.Document && null != this.Document.Database)
            {
                string path = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(this.Document.Database.Filename);
                if (!String.IsNullOrEmpty(path))
                {
                    Process.Start(path);
                    return;
                }
            }
            base.Execute(parameter);
        }
    }
    
    /// <summary>
    /// Copies the location to the clipboard. A clipboard exception is swallowed and the original
    /// command then runs instead.
    /// </summary>
    public class CopyFullPathCommand : OveloadCommandBase
    {
        public override void Execute(object parameter)
        {
            if (null != this.Document && null != this.Document.Database)
            {
                string path = ODMAManagedArx.SheetSetProcessor.GetFileDMSLocation(this.Document.Database.Filename);
                try
                {
                    if (!String.IsNullOrEmpty(path))
                    {
                        Clipboard.SetText(path);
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
