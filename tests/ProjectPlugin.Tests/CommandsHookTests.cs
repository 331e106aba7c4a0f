using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Input;
using Autodesk.Revit.UI.Events;
using Autodesk.Windows;
using ProjectPlugin.IntegratedCmdHandlers;
using ProjectPlugin.Utils;
using Xunit;

namespace ProjectPlugin.Tests
{
    public class CommandsHookTests
    {
        class HostCommand : ICommand
        {
            public int Runs;
            public event EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) => true;
            public void Execute(object parameter) => Runs++;
        }

        class RecordingHandler : CommandHandler
        {
            public bool? Answer;
            public readonly List<string> Calls = new List<string>();
            public override bool? WillStart(object parameter) { Calls.Add("WillStart"); return Answer; }
            public override void Ended(object parameter) { Calls.Add("Ended"); }
        }

        // The plug-in takes over the host's ribbon commands it handles (here one in a row panel of a host tab):
        // the handler is asked first, refuses or lets the host's own command run, and hears when it ended; the
        // hook can still run the host's command itself.
        [Fact]
        public void HookedRibbonCommand_AsksTheHandlerBeforeTheHostCommand()
        {
            var hostPrint = new HostCommand();
            var print = new RibbonButton { Id = "ID_TEST_PRINT", CommandHandler = hostPrint };
            var other = new RibbonButton { Id = "ID_TEST_OTHER", CommandHandler = new HostCommand() };
            var row = new RibbonRowPanel();
            row.Items.Add(print);
            var source = new RibbonPanelSource();
            source.Items.Add(row);
            source.Items.Add(other);
            var tab = new UIFramework.RvtRibbonTab();
            tab.Panels.Add(new UIFramework.RvtRibbonPanel { Source = source });
            UIFramework.RevitRibbonControl.RibbonControl.Tabs.Add(tab);

            var handler = new RecordingHandler { Answer = false };
            var hook = new CommandsHook();
            hook.AddHandler("ID_TEST_PRINT", handler);
            hook.SetHook();

            Assert.NotSame(hostPrint, print.CommandHandler);
            Assert.IsType<HostCommand>(other.CommandHandler);

            print.CommandHandler.Execute(print);
            Assert.Equal(0, hostPrint.Runs);
            Assert.Equal(new[] { "WillStart" }, handler.Calls);

            handler.Answer = null;
            print.CommandHandler.Execute(print);
            Assert.Equal(1, hostPrint.Runs);
            Assert.Equal(new[] { "WillStart", "WillStart", "Ended" }, handler.Calls);

            Assert.True(hook.ExecuteCommand("ID_TEST_PRINT", print));
            Assert.Equal(2, hostPrint.Runs);
            Assert.Same(print, hook.GetCommendRibonItem("ID_TEST_PRINT"));
        }

        // The plug-in disposes its hook when it shuts down: the host's application menu, opening later, no longer
        // has its recent documents hooked.
        [Fact]
        public void DisposedHook_LeavesTheApplicationMenuAlone()
        {
            var hostOpen = new HostCommand();
            var recent = new RibbonButton { Tag = new UIFramework.ControlHelperExtension { CommandId = "ID_TEST_RECENT" }, CommandHandler = hostOpen };
            var hook = new CommandsHook();
            hook.AddHandler("ID_TEST_RECENT", new RecordingHandler());
            hook.SetHook();
            hook.Dispose();

            ComponentManager.ApplicationMenu.MenuContent.RecentDocuments.Add(recent);
            try
            {
                ComponentManager.ApplicationMenu.RaiseOpening();
                Assert.Same(hostOpen, recent.CommandHandler);
            }
            finally
            {
                ComponentManager.ApplicationMenu.MenuContent.RecentDocuments.Remove(recent);
            }
        }

        // While the plug-in publishes, the host's replace-file question is put to the user again with the file
        // named in the host's message (the line after its first line break, up to ".pdf").
        [Fact]
        public void PublishReplaceFileDialog_NamesTheFileOfTheHostMessage()
        {
            object asked = null;
            UIFrameworkServices.TaskDialogService.Answer = (id, properties) => { asked = properties; return 6; };
            try
            {
                // The output hook's print-queue monitor needs System.Printing, which Mono lacks: the hook is not constructed.
                var output = (PrintOutputHookBase)FormatterServices.GetUninitializedObject(typeof(RevitNativeExportPdfLocationHook));
                var handler = new PrintHandler();
                typeof(PrintHandler).GetField("_printDlgHook", BindingFlags.Instance | BindingFlags.NonPublic)
                    .SetValue(handler, new PrintPdfWndHook { PrintOutputHook = output });
                var dialog = new TaskDialogShowingEventArgs("TaskDialog_Replace_File", "Replace the file?\nTower-A101.pdf already exists.");

                typeof(PrintHandler).GetMethod("RevitDlgShowingHandler", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(handler, new object[] { null, dialog });

                Assert.Equal("Tower-A101", ((Dictionary<string, string>)asked)["filename"]);
            }
            finally
            {
                UIFrameworkServices.TaskDialogService.Answer = null;
            }
        }
    }
}
