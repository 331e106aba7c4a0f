using System;
using System.Runtime.InteropServices;
using Xunit;

namespace PWRevitIntegr.Tests
{
    public partial class AddInTests
    {
        // the host's windows: stubs/native/user32 (a top-level window shown is activated; a child's menu is its id)
        [DllImport("user32.dll")] static extern IntPtr CreateWindowExW(int exStyle, string className, string windowName, uint style, int x, int y, int width, int height, IntPtr parent, IntPtr menu, IntPtr instance, IntPtr param);
        [DllImport("user32.dll")] static extern bool ShowWindow(IntPtr hWnd, int cmdShow);
        [DllImport("user32.dll")] static extern bool IsWindowVisible(IntPtr hWnd);
        [DllImport("user32.dll")] static extern IntPtr GetDlgItem(IntPtr hDlg, int id);
        [DllImport("user32.dll")] static extern bool DestroyWindow(IntPtr hWnd);

        static IntPtr ShowDialog(params int[] items)
        {
            IntPtr dlg = CreateWindowExW(0, "#32770", "", 0, 0, 0, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            foreach (int id in items)
                CreateWindowExW(0, "Button", "", 0x40000000 | 0x10000000, 0, 0, 0, 0, dlg, (IntPtr)id, IntPtr.Zero, IntPtr.Zero);
            ShowWindow(dlg, 5);
            return dlg;
        }

        // Save to Central: the command hooks the host's dialog; a dialog without all three of its items is left alone;
        // in its own dialog item 2290 is hidden and the dialog is the hook's, whose hooks are then reset.
        [Fact]
        public unsafe void SaveToCentralHookTakesItsDialogAndHidesItem2290()
        {
            var command = new SaveToCentral();
            IntPtr other = IntPtr.Zero, dlg = IntPtr.Zero, later = IntPtr.Zero;
            try
            {
                Assert.True(command.SetHook(7));
                other = ShowDialog(2290, 2815);
                Assert.True(IsWindowVisible(GetDlgItem(other, 2290)));
                Assert.Equal(0, command.GetHook()->Base.Hooked);

                dlg = ShowDialog(2290, 2815, 2323);
                Assert.False(IsWindowVisible(GetDlgItem(dlg, 2290)));
                Assert.True(IsWindowVisible(GetDlgItem(dlg, 2815)));
                Assert.Equal(dlg, command.GetHook()->Base.Window);

                later = ShowDialog(2290, 2815, 2323);
                Assert.True(IsWindowVisible(GetDlgItem(later, 2290)));
                Assert.Equal(dlg, command.GetHook()->Base.Window);
            }
            finally
            {
                command.Dispose();
                DestroyWindow(other);
                DestroyWindow(dlg);
                DestroyWindow(later);
            }
        }

        // Status bar: a click on the host's Worksets item reaches the hook the add-in attached at its start, which
        // runs the host's Worksets command in the add-in's place; with the integration off the item keeps the click.
        [Fact]
        public void StatusBarWorksetsClickRunsWorksetsThroughTheHook()
        {
            RevitHost.Host.CommandsRun.Clear();
            try
            {
                DS.DocStorage.Instance.IntegrationEnabled = false;
                RevitHost.Host.ClickStatusBar(33460);
                Assert.Empty(RevitHost.Host.CommandsRun);

                DS.DocStorage.Instance.IntegrationEnabled = true;
                RevitHost.Host.ClickStatusBar(33460);
                Assert.Equal(new[] { "ID_SETTINGS_PARTITIONS" }, RevitHost.Host.CommandsRun);
                Assert.False(RevitPlugin.Instance.CommandInProgress);
            }
            finally
            {
                DS.DocStorage.Instance.IntegrationEnabled = true;
            }
        }
    }
}
