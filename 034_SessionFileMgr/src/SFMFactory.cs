using System.Runtime.InteropServices;

namespace SessionFileMgr
{
    /// <summary>
    /// Gives the one session file manager of the process, set up with its views, its document information from
    /// the DMS and its standard commands.
    /// </summary>
    [ComVisible(false)]
    public static class SFMFactory
    {
        private static SFMFormMain s_sfm = null;

        public static ISessionFileMgrNet getSFMnet()
        {
            if (s_sfm == null)
            {
                s_sfm = new SFMFormMain();
                s_sfm.Initialise(InitialiseFlags.ShowToolBar | InitialiseFlags.ShowFilterBar | InitialiseFlags.ShowFlatView
                    | InitialiseFlags.ShowReferenceView | InitialiseFlags.ShowPreview | InitialiseFlags.ShowRecentList);
                s_sfm.SetDocInfoProvider(new DocumentsInfoProvider());
                s_sfm.AddCommand(new CommandCheckOut());
                s_sfm.AddCommand(new CommandCheckIn());
                s_sfm.AddCommand(new CommandCopyOut());
                s_sfm.AddCommand(new CommandFree());
                s_sfm.AddCommand(new CommandOpenInPWE());
            }
            return s_sfm;
        }
    }
}
