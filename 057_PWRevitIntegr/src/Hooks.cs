// The add-in's dialog hooks, managed, from the readable hook bodies of the decompiled Module1.cs (which stays out of
// the build): each handler is a plain struct that the add-in holds by pointer, as it did. NativeHooks creates it; a
// command about to show a host dialog hooks its handler (one at a time, the ones that live with the add-in aside): a
// WinHooks (ProjectPlugin's CBT hook) hands each activated window to the handler's OnWindow, its dialog test (the
// dialog's items) and what it does on that dialog; the status-bar hooks subclass their item of the host's
// status bar (a WndProcHook) and run their command when it is clicked; the main window's hook subclasses the host's
// main window and runs the registered command of a menu command (WM_COMMAND) whose id the registry holds.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;

namespace PWRevitIntegr.Core
{
    // named by RevitPlugin's usings; its native classes are the hooks below
}

namespace PWRevitIntegr
{
    /// <summary>A native window (its handle).</summary>
    public struct HWND__ { public IntPtr Handle; }

    /// <summary>The hook handlers, by the dialog they look for.</summary>
    public enum HookKind
    {
        SelectFamilyDlg = 1, CadReferenceAttach, FileDialog, Print, SaveToCentral, FileRVTRef, FileOpen, SaveOptions, RevitWnd,
        StatusBarWorksets, StatusBarEditRequest, FileLoadGRP, ManageImages, FamilyTypes, ProjectParameters,
        EditSharedParams, FillPatterns, PropertySet, EditingRequest, EditRequestMsg, ExportCADTab
    }

    /// <summary>What every hook handler holds: its kind, whether it has found its dialog and that dialog (the window
    /// its command then works on).</summary>
    public struct HookHandlerBase { public HookKind Kind; public int Hooked; public IntPtr Window; }

    public struct FileOpenHookHandler { public HookHandlerBase Base; }
    public struct SaveOptionsHookHandler { public HookHandlerBase Base; }
    public struct RevitWndHookHandler { public HookHandlerBase Base; }
    public struct RenderPaletteHookHandler { public HookHandlerBase Base; }
    public struct ProjectBrowserHookInstaller { public HookHandlerBase Base; }
    public struct ElementBorrowingHookHandler { public HookHandlerBase Base; }
    public struct StatusBarWorksetsHook { public HookHandlerBase Base; }
    public struct StatusBarEditRequestHook { public HookHandlerBase Base; }
    public struct SelectFamilyDlgHookHandler { public HookHandlerBase Base; }
    public struct SaveToCentralHookHandler { public HookHandlerBase Base; }
    public struct FileRVTRefHookHandler { public HookHandlerBase Base; }
    public struct CadReferenceAttachHookHandler { public HookHandlerBase Base; }
    public struct FileLoadGRPHookHandler { public HookHandlerBase Base; }
    public struct FileDialogHookHandler { public HookHandlerBase Base; }
    public struct PrintHookHandler { public HookHandlerBase Base; }
    public struct ExportIFCWPFHookHandler { public HookHandlerBase Base; }

    /// <summary>Creates and frees the hook handlers and holds their behaviour: while a dialog handler is hooked, a CBT
    /// hook on the host's UI thread hands it the windows activated there, until it has found its dialog.</summary>
    internal static unsafe class NativeHooks
    {
        private const int SW_HIDE = 0;
        private const int IDC_FILE_NAME = 13006;

        private static class NativeMethods
        {
            [DllImport("user32.dll")]
            public static extern bool IsWindow(IntPtr hWnd);
        }

        private class DialogHook : IHook
        {
            public IntPtr Handler;
            public bool Permanent;
            public WinHooks WinHook { get; set; }
            public void ProcessWindow(IntPtr hWnd)
            {
                OnWindow((HookHandlerBase*)Handler, hWnd);
            }
        }

        /// <summary>A status-bar item of the host's main window, subclassed: its messages go to the handler first.</summary>
        private class StatusBarItemHook : WndProcHook
        {
            public IntPtr Handler;
            public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                return OnMessage((HookHandlerBase*)Handler, msg) ? IntPtr.Zero : base.NewWndProc(hWnd, msg, wParam, lParam);
            }
        }

        /// <summary>The host's main window, subclassed: its menu commands go to the handler first; one it takes is
        /// handed on to the window's own procedure when the command asks for the host's handling.</summary>
        private class MainWindowHook : WndProcHook
        {
            public IntPtr Handler;
            public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                if (Win32.WM_COMMAND == msg && OnCommand((HookHandlerBase*)Handler, this, wParam))
                    return IntPtr.Zero;
                return base.NewWndProc(hWnd, msg, wParam, lParam);
            }

            public void PassOn(IntPtr wParam)
            {
                base.NewWndProc(HookedWnd, Win32.WM_COMMAND, wParam, IntPtr.Zero);
            }
        }

        private static readonly Dictionary<IntPtr, DialogHook> s_hooks = new Dictionary<IntPtr, DialogHook>();
        private static readonly Dictionary<IntPtr, WndProcHook> s_windowHooks = new Dictionary<IntPtr, WndProcHook>();

        /// <summary>What a file dialog handler puts into its dialog before accepting it: the file name and the states of
        /// check boxes, by their item ids.</summary>
        private static readonly Dictionary<IntPtr, string> s_fileNames = new Dictionary<IntPtr, string>();
        private static readonly Dictionary<IntPtr, Dictionary<int, bool>> s_checkBoxes = new Dictionary<IntPtr, Dictionary<int, bool>>();

        /// <summary>The main window's hook while it runs a menu command, and the command's message.</summary>
        private static MainWindowHook s_menuCommandHook;
        private static IntPtr s_menuCommandWParam;

        /// <summary>The dialog items by which each handler knows its dialog.</summary>
        private static readonly Dictionary<HookKind, int[]> s_dialogItems = new Dictionary<HookKind, int[]>
        {
            { HookKind.SaveToCentral, new[] { 2290, 2815, 2323 } },
            { HookKind.FileOpen, new[] { 3601, 2275, 2274 } },
            { HookKind.FileLoadGRP, new[] { 2604, 2622, 2621 } },
            { HookKind.ManageImages, new[] { 2092, 2895, 2892 } },
            { HookKind.FamilyTypes, new[] { 2023, 2025 } },
            { HookKind.ProjectParameters, new[] { 2137, 2581 } },
            { HookKind.EditSharedParams, new[] { 2240, 2468, 2193 } },
            { HookKind.FillPatterns, new[] { 2001 } },
            { HookKind.PropertySet, new[] { 4029 } },
            { HookKind.EditingRequest, new[] { 2168, 2658, 2657, 2659 } },
            { HookKind.EditRequestMsg, new[] { 4060, 4061 } },
        };

        /// <summary>A handler; the ones that live with the add-in watch the host's windows from now on.</summary>
        internal static T* New<T>(HookKind kind, bool permanent = false) where T : unmanaged
        {
            T* handler = (T*)Marshal.AllocHGlobal(sizeof(T));
            *handler = default(T);
            ((HookHandlerBase*)handler)->Kind = kind;
            if (permanent)
                Hook(handler, true);
            return handler;
        }

        /// <summary>The handler looks for its dialog from now on, in place of the one that did (one at a time).</summary>
        internal static void SetHook(void* handler)
        {
            ResetHooks();
            Hook(handler, false);
        }

        private static void Hook(void* handler, bool permanent)
        {
            try
            {
                var hook = new DialogHook { Handler = (IntPtr)handler, Permanent = permanent };
                new WinHooks(hook);
                s_hooks[(IntPtr)handler] = hook;
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                // no Win32 window manager (Mono on Linux): the host's dialogs are not native windows here
            }
        }

        /// <summary>A status-bar hook: its item (by its id) among the windows of the host's main window is subclassed.</summary>
        private static T* NewStatusBarHook<T>(HookKind kind, IntPtr hMainWnd) where T : unmanaged
        {
            T* handler = (T*)Marshal.AllocHGlobal(sizeof(T));
            *handler = default(T);
            ((HookHandlerBase*)handler)->Kind = kind;
            if (IntPtr.Zero == hMainWnd)
                return handler;
            try
            {
                foreach (IntPtr hChild in Win32.GetChildWindows(hMainWnd))
                {
                    IntPtr hItem = Win32.GetDlgItem(hChild, GetItemId((HookHandlerBase*)handler));
                    if (IntPtr.Zero == hItem) continue;
                    var hook = new StatusBarItemHook { Handler = (IntPtr)handler };
                    hook.Attach(hItem);
                    s_windowHooks[(IntPtr)handler] = hook;
                    break;
                }
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                // no Win32 window manager (Mono on Linux)
            }
            return handler;
        }

        /// <summary>The main window's hook: the host's main window is subclassed.</summary>
        internal static RevitWndHookHandler* NewRevitWndHook(IntPtr hMainWnd)
        {
            RevitWndHookHandler* handler = New<RevitWndHookHandler>(HookKind.RevitWnd);
            ((HookHandlerBase*)handler)->Window = hMainWnd;
            if (IntPtr.Zero == hMainWnd)
                return handler;
            try
            {
                var hook = new MainWindowHook { Handler = (IntPtr)handler };
                if (hook.Attach(hMainWnd))
                    s_windowHooks[(IntPtr)handler] = hook;
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                // no Win32 window manager (Mono on Linux)
            }
            return handler;
        }

        internal static void Free(void* handler)
        {
            if (handler == null) return;
            s_fileNames.Remove((IntPtr)handler);
            s_checkBoxes.Remove((IntPtr)handler);
            if (s_hooks.TryGetValue((IntPtr)handler, out DialogHook hook))
            {
                hook.WinHook.UnHook();
                s_hooks.Remove((IntPtr)handler);
            }
            if (s_windowHooks.TryGetValue((IntPtr)handler, out WndProcHook windowHook))
            {
                windowHook.Detach();
                s_windowHooks.Remove((IntPtr)handler);
            }
            Marshal.FreeHGlobal((IntPtr)handler);
        }

        /// <summary>Unhooks the handler looking for its dialog now (the ones that live with the add-in stay).</summary>
        internal static void ResetHooks()
        {
            foreach (var hook in new List<KeyValuePair<IntPtr, DialogHook>>(s_hooks))
                if (!hook.Value.Permanent)
                {
                    hook.Value.WinHook.UnHook();
                    s_hooks.Remove(hook.Key);
                }
            DS.Logger.WriteTrace("Hooks reset");
        }

        /// <summary>The handler takes its dialog: the window its command then works on.</summary>
        private static void Attach(HookHandlerBase* self, IntPtr hWnd)
        {
            self->Window = hWnd;
            self->Hooked = 1;
        }

        private static bool HasItems(IntPtr hWnd, int[] items)
        {
            foreach (int item in items)
                if (IntPtr.Zero == Win32.GetDlgItem(hWnd, item))
                    return false;
            return true;
        }

        /// <summary>A file dialog handler's test: the file dialog of its own kind, any file dialog for the others.</summary>
        internal static bool IsTargetDialog(HookHandlerBase* self, IntPtr hWnd)
        {
            int[] items;
            return !s_dialogItems.TryGetValue(self->Kind, out items) || HasItems(hWnd, items);
        }

        /// <summary>An activated window: the handler tests whether it is its dialog and, if so, takes it (the Save to
        /// Central dialog without its item 2290; the editing request message is answered OK).</summary>
        internal static void OnWindow(HookHandlerBase* self, IntPtr hWnd)
        {
            switch (self->Kind)
            {
                case HookKind.ExportCADTab:
                    Attach(self, hWnd);
                    return;
                case HookKind.FileDialog:
                case HookKind.FileRVTRef:
                case HookKind.FileOpen:
                case HookKind.FileLoadGRP:
                    // their OnWindow is native: they take the dialog their IsTargetDialog accepts, as the others do,
                    // and fill it in where their command gave them what to put there
                    if (NativeMethods.IsWindow(hWnd) && IsTargetDialog(self, hWnd))
                    {
                        ResetHooks();
                        Attach(self, hWnd);
                        FillFileDialog(self, hWnd);
                    }
                    return;
            }
            if (!s_dialogItems.TryGetValue(self->Kind, out int[] items))
            {
                // no readable body: the window activated is kept
                Attach(self, hWnd);
                return;
            }
            if (!NativeMethods.IsWindow(hWnd) || !HasItems(hWnd, items))
                return;
            if (HookKind.SaveToCentral == self->Kind)
                Win32.NativeMethods.ShowWindow(Win32.GetDlgItem(hWnd, 2290), SW_HIDE);
            ResetHooks();
            if (HookKind.EditRequestMsg == self->Kind)
                Win32.SendMessage(hWnd, Win32.WM_COMMAND, (IntPtr)Win32.IDOK, IntPtr.Zero);
            else
                Attach(self, hWnd);
        }

        /// <summary>The handler is to put the file name (and the check boxes' states) into the file dialog it takes, and
        /// accept it.</summary>
        internal static void SetFileDialogInput(void* handler, string sFileName, Dictionary<int, bool> checkBoxes)
        {
            s_fileNames[(IntPtr)handler] = sFileName;
            s_checkBoxes[(IntPtr)handler] = checkBoxes ?? new Dictionary<int, bool>();
        }

        /// <summary>The file dialog the handler took: its file name box gets the file name, its check boxes their
        /// states, and it is accepted (OK); once.</summary>
        private static void FillFileDialog(HookHandlerBase* self, IntPtr hWnd)
        {
            string sFileName;
            if (!s_fileNames.TryGetValue((IntPtr)self, out sFileName))
                return;
            s_fileNames.Remove((IntPtr)self);
            Win32.NativeMethods.SendMessage(Win32.GetDlgItem(hWnd, IDC_FILE_NAME), Win32.WM_SETTEXT, IntPtr.Zero, sFileName);
            foreach (KeyValuePair<int, bool> checkBox in s_checkBoxes[(IntPtr)self])
                Win32.SetCheckBoxState(Win32.GetDlgItem(hWnd, checkBox.Key), checkBox.Value);
            Win32.SendMessage(hWnd, Win32.WM_COMMAND, (IntPtr)Win32.IDOK, IntPtr.Zero);
        }

        /// <summary>The status-bar item a status-bar hook subclasses.</summary>
        internal static int GetItemId(HookHandlerBase* self)
        {
            return HookKind.StatusBarWorksets == self->Kind ? 33460 : HookKind.StatusBarEditRequest == self->Kind ? 752 : -1;
        }

        /// <summary>A message to a status-bar item: a click (WM_LBUTTONUP) with the integration on runs the item's
        /// command (Worksets, Editing Requests) in the add-in's place; the item does not see it then.</summary>
        internal static bool OnMessage(HookHandlerBase* self, uint uMsg)
        {
            if (!DS.DocStorage.Instance.IntegrationEnabled)
                return false;
            if (Win32.WM_LBUTTONUP != uMsg)
                return false;
            RevitPlugin.Instance.CommandInProgress = true;
            try
            {
                if (HookKind.StatusBarWorksets == self->Kind)
                    new Worksets().Execute();
                else
                    new EditingRequests().Execute();
            }
            finally
            {
                RevitPlugin.Instance.CommandInProgress = false;
            }
            return true;
        }

        /// <summary>A menu command to the host's main window: with the integration on, the registered command of its id
        /// runs in the host's place (the window's procedure does not see it then, unless the command hands it on).</summary>
        private static bool OnCommand(HookHandlerBase* self, MainWindowHook hook, IntPtr wParam)
        {
            int iCommandId = (int)((long)wParam & 0xFFFF);
            if (!DS.DocStorage.Instance.IntegrationEnabled || !CommandsRegistry.HasCommand(iCommandId) || null != s_menuCommandHook)
                return false;
            CommandBase command = CommandsRegistry.GetCommand(iCommandId);
            DS.Logger.WriteTrace("CMD STARTED: " + command.GetType().Name);
            s_menuCommandHook = hook;
            s_menuCommandWParam = wParam;
            RevitPlugin.Instance.CommandInProgress = true;
            try
            {
                command.Execute();
            }
            finally
            {
                RevitPlugin.Instance.CommandInProgress = false;
                s_menuCommandHook = null;
                DS.Logger.WriteTrace("CMD ENDED: " + command.GetType().Name);
            }
            return true;
        }

        /// <summary>The standard handling of the menu command the main window's hook runs now: its message goes on to
        /// the window's own procedure (once); false when no menu command runs.</summary>
        internal static bool PassOnMenuCommand()
        {
            MainWindowHook hook = s_menuCommandHook;
            if (null == hook)
                return false;
            s_menuCommandHook = null;
            hook.PassOn(s_menuCommandWParam);
            return true;
        }

        internal static SelectFamilyDlgHookHandler* NewSelectFamilyDlgHook()
        {
            return New<SelectFamilyDlgHookHandler>(HookKind.SelectFamilyDlg);
        }
        internal static CadReferenceAttachHookHandler* NewCadReferenceAttachHook()
        {
            return New<CadReferenceAttachHookHandler>(HookKind.CadReferenceAttach);
        }
        internal static FileDialogHookHandler* NewFileDialogHook()
        {
            return New<FileDialogHookHandler>(HookKind.FileDialog);
        }
        internal static PrintHookHandler* NewPrintHook()
        {
            return New<PrintHookHandler>(HookKind.Print);
        }
        internal static SaveToCentralHookHandler* NewSaveToCentralHook()
        {
            return New<SaveToCentralHookHandler>(HookKind.SaveToCentral);
        }
        internal static FileLoadGRPHookHandler* NewFileLoadGRPHook()
        {
            return New<FileLoadGRPHookHandler>(HookKind.FileLoadGRP);
        }
        internal static FileOpenHookHandler* NewFileOpenHook()
        {
            return New<FileOpenHookHandler>(HookKind.FileOpen, true);
        }
        internal static SaveOptionsHookHandler* NewSaveOptionsHook()
        {
            return New<SaveOptionsHookHandler>(HookKind.SaveOptions, true);
        }
        internal static StatusBarWorksetsHook* NewStatusBarWorksetsHook(IntPtr hMainWnd)
        {
            return NewStatusBarHook<StatusBarWorksetsHook>(HookKind.StatusBarWorksets, hMainWnd);
        }
        internal static StatusBarEditRequestHook* NewStatusBarEditRequestHook(IntPtr hMainWnd)
        {
            return NewStatusBarHook<StatusBarEditRequestHook>(HookKind.StatusBarEditRequest, hMainWnd);
        }
    }

    /// <summary>State of the host's main window that the hooks keep.</summary>
    internal static class RevitGlobals
    {
        /// <summary>Set while the add-in shows a modal window of its own over the host's main window.</summary>
        internal static bool IsRevitWndLocked { get; set; }
    }

    public partial class LoadFamilyCmd
    {
        private unsafe void DestroySelectFamilyHook() { NativeHooks.Free(m_pSelectFamilyDlgHook); m_pSelectFamilyDlgHook = null; }
    }

    public partial class SaveToCentral
    {
        // WM 32869, as 004's comment on the class gives.
        public SaveToCentral() : base(32869, "ID_FILE_SAVE_TO_MASTER") { }

        /// <summary>Hooks the host's Save to Central dialog for the document about to be synchronized.</summary>
        public virtual unsafe bool SetHook(long lDocID)
        {
            if (hook == null)
                hook = NativeHooks.NewSaveToCentralHook();
            NativeHooks.SetHook(hook);
            return true;
        }
        private unsafe void DestroyCentralHook() { NativeHooks.Free(hook); hook = null; }
        private void FinalizeCentralHook()
        {
            DestroyCentralHook();
        }
    }

    public partial class AttachReference
    {
        private unsafe void DestroyRvtRefHook() { NativeHooks.Free(m_pRvtRefAttachHook); m_pRvtRefAttachHook = null; }
        private void FinalizeRvtRefHook()
        {
            DestroyRvtRefHook();
        }
    }
}
