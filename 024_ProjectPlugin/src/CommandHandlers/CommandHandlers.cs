/*
 * Registers one handler per intercepted Revit command on the given hook when constructed, and
 * gives each handler the application; four commands are keyed by the names of their postable
 * command IDs.
 */
using Autodesk.Revit.UI;
using ProjectPlugin.IntegratedCmdHandlers;
using ProjectPlugin.Utils;

namespace ProjectPlugin.CommandHandlers
{
    class CommandHandlers
    {
        public CommandHandlers(CommandsHook hook, Application app)
        {
            // The eTransmit add-in command is keyed by a literal custom-control name rather than
            // by a postable command lookup.
            hook.AddHandler("CustomCtrl_%CustomCtrl_%Add-Ins%eTransmit%eTransmit", new ETransmitHandler() { Application = app });
            hook.AddHandler(RevitCommandId.LookupPostableCommandId(PostableCommand.Print).Name, new PrintHandler() { Application = app });
            hook.AddHandler(RevitCommandId.LookupPostableCommandId(PostableCommand.RenderInCloud).Name, new RenderHandler() { Application = app });
            hook.AddHandler(RevitCommandId.LookupPostableCommandId(PostableCommand.ReloadLatest).Name, new ReloadLatestHandler() { Application = app });
            hook.AddHandler(RevitCommandId.LookupPostableCommandId(PostableCommand.ManageLinks).Name, new ManageLinksHandler() { Application = app });
        }
    }
}
