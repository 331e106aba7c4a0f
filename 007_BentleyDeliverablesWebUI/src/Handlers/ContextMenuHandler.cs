/*
 * Replaces Chromium's context menu with a WPF one. OnBeforeContextMenu rebuilds CEF's menu model
 * according to whether the click hit an editable field, a selection, or neither. RunContextMenu
 * then copies that model into a WPF ContextMenu on the browser's dispatcher thread and maps each
 * item to a frame or browser action. Closing the menu cancels the CEF callback, and
 * OnContextMenuDismissed detaches the menu from the control.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Bentley.Deliverables.WebUI.Properties;
using CefSharp;
using CefSharp.Wpf;

namespace Bentley.Deliverables.WebUI.Handlers
{
    internal class ContextMenuHandler : IContextMenuHandler
    {

        public void OnBeforeContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model)
        {
            // Clearing first drops every default CEF entry, so only the items added below appear.
            model.Clear();

            // The two flags choose the layout. In an editable field you get undo, cut, copy, paste
            // and delete. With only a selection you get copy. On plain page content you get a
            // reload entry instead.
            bool isEditable = parameters.TypeFlags.HasFlag(ContextMenuType.Editable);
            bool isSelection = parameters.TypeFlags.HasFlag(ContextMenuType.Selection);

            if (isEditable)
            {
                model.AddItem(CefMenuCommand.Undo,  Resources.Menu_Undo);
                // Items are always added but disabled when the edit state disallows them, so an
                // empty field still shows Undo, greyed out.
                model.SetEnabled(CefMenuCommand.Undo, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanUndo));

                model.AddSeparator();
                model.AddItem(CefMenuCommand.Cut, Resources.Menu_Cut);
                model.SetEnabled(CefMenuCommand.Cut, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanCut));
            }

            if (isEditable || isSelection)
            {
                // Copy is available when you have an editable target or the target contains a selection
                model.AddItem(CefMenuCommand.Copy, Resources.Menu_Copy);
                model.SetEnabled(CefMenuCommand.Copy, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanCopy));
            }

            if (isEditable)
            {
                // Paste is only available when you have an editable target
                model.AddItem(CefMenuCommand.Paste, Resources.Menu_Paste);
                model.SetEnabled(CefMenuCommand.Paste, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanPaste));
                model.AddItem(CefMenuCommand.Delete, Resources.Menu_Delete);
                model.SetEnabled(CefMenuCommand.Delete, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanDelete));
            }

            // Select all and print appear in every layout. Print is never disabled.
            model.AddItem(CefMenuCommand.SelectAll, Resources.Menu_SelectAll);
            model.SetEnabled(CefMenuCommand.SelectAll, parameters.EditStateFlags.HasFlag(ContextMenuEditState.CanSelectAll));

            model.AddItem(CefMenuCommand.Print, Resources.Menu_Print);

            if (!isEditable && !isSelection)
            {
                // We're not in an editable element so we'll add reload items
                model.AddSeparator();
                model.AddItem(CefMenuCommand.Reload, Resources.Menu_Reload);
            }
        }

        public bool OnContextMenuCommand(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags)
        {
            // Returning false leaves any command routed through CEF to its default handling. Items
            // in the WPF menu run their own commands instead.
            return false;
        }
        public void OnContextMenuDismissed(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame)
        {
            var webBrowser = (ChromiumWebBrowser)chromiumWebBrowser;
            // ContextMenu is a WPF property, so it must be set on the control's dispatcher thread
            // rather than the CEF thread that raises this callback.
            webBrowser.Dispatcher.Invoke(() =>
            {
                webBrowser.ContextMenu = null;
            });
        }

        public bool RunContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback)
        {
            var webBrowser = (ChromiumWebBrowser)chromiumWebBrowser;
            // ToList reads the lazily enumerated model on the calling thread now, rather than
            // later inside the dispatcher lambda.
            var menuItems = GetMenuItems(model).ToList();
            webBrowser.Dispatcher.Invoke(() =>
            {
                // The menu is opened as it is created. The Closed handler added next tells CEF the
                // menu is finished, whether or not an item was chosen.
                var contextMenu = new ContextMenu { IsOpen = true };
                RoutedEventHandler handler = (s, e) =>
                {
                    // The callback may already be disposed by the time the menu closes, so Cancel
                    // is only called while it is still live.
                    if (!callback.IsDisposed)
                    {
                        callback.Cancel();
                    }
                };
                contextMenu.Closed += handler;
                foreach (var item in menuItems)
                {
                    // A separator shows up in the model as a blank label with no command id.
                    if (item.Item2 == CefMenuCommand.NotFound && string.IsNullOrWhiteSpace(item.Item1))
                    {
                        contextMenu.Items.Add(new Separator());
                    }
                    else
                    {
                        var menuItem = new MenuItem
                        {
                            Header = item.Item1.Replace("&", "_"),
                            IsEnabled = item.Item3,
                            Command = new RelayCommand(() =>
                            {
                                // Only the listed commands act. Any other command id gives a menu
                                // item that does nothing when clicked. ReloadNoCache reloads while
                                // ignoring the cache.
                                switch (item.Item2)
                                {
                                    case CefMenuCommand.Cut:
                                        browser.FocusedFrame.Cut();
                                        break;
                                    case CefMenuCommand.Copy:
                                        browser.FocusedFrame.Copy();
                                        break;
                                    case CefMenuCommand.Paste:
                                        browser.FocusedFrame.Paste();
                                        break;
                                    case CefMenuCommand.Delete:
                                        browser.FocusedFrame.Delete();
                                        break;
                                    case CefMenuCommand.Undo:
                                        browser.FocusedFrame.Undo();
                                        break;
                                    case CefMenuCommand.SelectAll:
                                        browser.FocusedFrame.SelectAll();
                                        break;
                                    case CefMenuCommand.Print:
                                        browser.Print();
                                        break;
                                    case CefMenuCommand.ReloadNoCache:
                                        browser.Reload(true);
                                        break;
                                    case CefMenuCommand.Reload:
                                        browser.Reload();
                                        break;
                                }
                            })
                        };
                        contextMenu.Items.Add(menuItem);
                    }
                }
                webBrowser.ContextMenu = contextMenu;
            });
            // Returning true tells CEF this handler showed the menu, so CEF does not show its own.
            return true;
        }
        private static IEnumerable<Tuple<string, CefMenuCommand, bool>> GetMenuItems(IMenuModel model)
        {
            // Each tuple holds label, command id and enabled state, in model order.
            for (var i = 0; i < model.Count; i++)
            {
                var header = model.GetLabelAt(i);
                var commandId = model.GetCommandIdAt(i);
                var enabled = model.IsEnabledAt(i);
                yield return new Tuple<string, CefMenuCommand, bool>(header, commandId, enabled);
            }
        }

    }
}
