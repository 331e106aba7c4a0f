// The handler of the host commands that the plug-in watches (registered by the ARX's start as
// ManagedServices.CommandHandlerProvider; written from its callers, its body was native): while the drawing compare
// runs, its dialog is hooked so that it shows and opens DMS documents (DrawingCompare.CompareHook).
public class CommandHandlerProvider : ODMAManagedArx.ICommandHandlerProvider
{
    public void WillStart(string command)
    {
        if (command == ODMAManagedArx.DrawingCompare.CompareCommandHandler.CommandName)
            ODMAManagedArx.DrawingCompare.Hooks.SetCompareHook();
    }

    public void Ended(string command)
    {
        if (command == ODMAManagedArx.DrawingCompare.CompareCommandHandler.CommandName)
            ODMAManagedArx.DrawingCompare.Hooks.UnHook();
    }
}
