using System;

public class PWRibbonControl
{
    private static ODMAManagedArx.PWRibbon s_PWRibbon = null;

    private static System.EventHandler RibbonInitHandler = null;

    private static unsafe void RibbonInitialisedHandler(Object sender, EventArgs args)
    {
        Module1.InitialiseRibbonUi(Module1.RibbonUiState);
    }

    public static void Uninitialise()
    {
        if (RibbonInitHandler != null)
        {
            s_PWRibbon.RibbonInitialised -= RibbonInitHandler;
        }
        RibbonInitHandler = null;
        s_PWRibbon = null;
        ODMAManagedArx.DmsOnOffProvider.Instance = null;
    }
}
public class XrefUpdater : ODMAManagedArx.IXrefPathUpdater
{
}
