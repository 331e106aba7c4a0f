// The add-in's dialog hooks, managed (their native bodies stand in the decompiled Module1.cs, which stays out of the
// build): each handler is a plain struct that the add-in holds by pointer, as it did; NativeHooks creates it and
// installs a WinHooks (ProjectPlugin's CBT hook) that hands each activated window to the handler's dialog test.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ProjectPlugin.Utils;

namespace PWRevitIntegr.Core
{
    // named by RevitPlugin's usings; its native classes are the hooks below
}

namespace PWRevitIntegr
{
    /// <summary>A native window (its handle).</summary>
    public struct HWND__ { public IntPtr Handle; }

    /// <summary>What every hook handler holds: its kind and whether it has found its dialog.</summary>
    public struct HookHandlerBase { public int Kind; public int Hooked; public IntPtr LastWindow; }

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
    public struct FileDialogHookHandler { public HookHandlerBase Base; }
    public struct PrintHookHandler { public HookHandlerBase Base; }
    public struct ExportIFCWPFHookHandler { public HookHandlerBase Base; }

    /// <summary>Creates and frees the hook handlers; while one lives, a CBT hook on the host's UI thread records the
    /// windows it activates.</summary>
    internal static unsafe class NativeHooks
    {
        private class WindowRecorder : IHook
        {
            public IntPtr Handler;
            public WinHooks WinHook { get; set; }
            public void ProcessWindow(IntPtr hWnd) { ((HookHandlerBase*)Handler)->LastWindow = hWnd; ((HookHandlerBase*)Handler)->Hooked = 1; }
        }

        private static readonly Dictionary<IntPtr, WinHooks> s_hooks = new Dictionary<IntPtr, WinHooks>();

        internal static T* New<T>(int kind) where T : unmanaged
        {
            T* handler = (T*)Marshal.AllocHGlobal(sizeof(T));
            *handler = default(T);
            ((HookHandlerBase*)handler)->Kind = kind;
            try
            {
                s_hooks[(IntPtr)handler] = new WinHooks(new WindowRecorder { Handler = (IntPtr)handler });
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                // no Win32 window manager (Mono on Linux): the host's dialogs are not native windows here
            }
            return handler;
        }

        internal static void Free(void* handler)
        {
            if (handler == null) return;
            if (s_hooks.TryGetValue((IntPtr)handler, out WinHooks hook))
            {
                hook.UnHook();
                s_hooks.Remove((IntPtr)handler);
            }
            Marshal.FreeHGlobal((IntPtr)handler);
        }

        internal static SelectFamilyDlgHookHandler* NewSelectFamilyDlgHook() => New<SelectFamilyDlgHookHandler>(1);
        internal static CadReferenceAttachHookHandler* NewCadReferenceAttachHook() => New<CadReferenceAttachHookHandler>(2);
        internal static FileDialogHookHandler* NewFileDialogHook() => New<FileDialogHookHandler>(3);
        internal static PrintHookHandler* NewPrintHook() => New<PrintHookHandler>(4);
        internal static SaveToCentralHookHandler* NewSaveToCentralHook() => New<SaveToCentralHookHandler>(5);
        internal static FileRVTRefHookHandler* NewFileRVTRefHook() => New<FileRVTRefHookHandler>(6);
        internal static FileOpenHookHandler* NewFileOpenHook() => New<FileOpenHookHandler>(7);
        internal static SaveOptionsHookHandler* NewSaveOptionsHook() => New<SaveOptionsHookHandler>(8);
        internal static RevitWndHookHandler* NewRevitWndHook() => New<RevitWndHookHandler>(9);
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
            return true;
        }
        private unsafe void DestroyCentralHook() { NativeHooks.Free(hook); hook = null; }
        private void FinalizeCentralHook() => DestroyCentralHook();
    }

    public partial class AttachReference
    {
        private unsafe void DestroyRvtRefHook() { NativeHooks.Free(m_pRvtRefAttachHook); m_pRvtRefAttachHook = null; }
        private void FinalizeRvtRefHook() => DestroyRvtRefHook();
    }
}
