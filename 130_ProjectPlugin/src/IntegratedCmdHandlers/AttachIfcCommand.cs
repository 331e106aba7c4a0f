/*
 * Links an IFC file from a project item by running Revit's ID_IFC_LINK command. While that command
 * runs, IfcHook recognises the link dialog by its file combo box and types in the item's mapped
 * local path. Before the command runs, a click is sent to the centre of the active view's window,
 * or to the main window if that window cannot be found. IfcHook applies no extra parameters, so
 * the dialog is confirmed with only the file name.
 */
using System;
using PwdiProject;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachIfcCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".ifc.ifcZIP.ifcXML";

        public AttachIfcCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_IFC_LINK";
        }

        protected override IHook GetHook()
        {
            return new IfcHook { FileName = GetItemPath() };
        }

        /// <summary>
        /// This searches only the first MDIClient child of the main window for a child whose text
        /// equals "view title - document title", reading at most 260 characters. Example: view
        /// "Level 1" in document "Tower" matches the window text "Level 1 - Tower". It returns
        /// IntPtr.Zero when there is no active document or no match.
        /// </summary>
        private IntPtr GetActiveView()
        {
            var doc = Application.Instance.UIApp.ActiveUIDocument;
            if (null == doc)
                return IntPtr.Zero;

            var revitClassWnd = Application.MainWindow;

            foreach (IntPtr window in Win32.GetChildWindows(revitClassWnd))
            {
                if (Win32.GetClassName(window) == "MDIClient")
                {
                    var windowName = doc.ActiveView.Title + " - " + doc.Document.Title;
                    foreach (IntPtr viewWindow in Win32.GetChildWindows(window))
                    {
                        if (Win32.GetWindowText(viewWindow, 260) == windowName)
                            return viewWindow;
                    }
                    break;
                }
            }
            return IntPtr.Zero;
        }

        protected override void PrepareForCommandExecution()
        {
            var window = Application.MainWindow;
            var activeView = GetActiveView();
            if(IntPtr.Zero != activeView)
                window = activeView;

            Win32.ClickInCenter(window);
        }

        public class IfcHook : AttachHookBase
        {
            protected override void ApplyParameters(IntPtr hwnd)
            {
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                const uint WmChar = 0x0102;

                using (new ScopesLogger())
                {
                    var fileComboBox = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(fileComboBox, FileName);
                    // After the text is set, a WM_CHAR message with character code 32 is sent to
                    // the combo box.
                    Win32.SendMessage(fileComboBox, WmChar, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                // Any window that has a control with the file combo box id is treated as the IFC
                // link dialog.
                return Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox) != IntPtr.Zero;
            }
        }
    }
}
