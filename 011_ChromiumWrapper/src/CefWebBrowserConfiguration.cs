using System;
using System.IO;
using CefSharp;
using CefSharp.Wpf;

namespace ChromiumWrapper
    {
    /// <summary>
    /// Class that allow us to initialize our instance of CEF using the right options. 
    /// </summary>
    public static class CefWebBrowserConfiguration
        {
        public static void InitializeCef ()
            {
            if ( !Cef.IsInitialized )
                {
                // Explicitly turning these 2 on solves a mouse-scroll lag issue that was throwing off user interaction.
                CefSharpSettings.ConcurrentTaskExecution = true;
                var settings = new CefSettings ()
                    {
                    CachePath = Path.Combine (Path.GetDirectoryName (Environment.GetFolderPath ( Environment.SpecialFolder.LocalApplicationData)), s_pathToCacheFolder, s_cacheFolderName)
                    };
                
                settings.SetOffScreenRenderingBestPerformanceArgs ();
                settings.CefCommandLineArgs.Add ( "disable-threaded-scrolling", "1" );
                
                Cef.Initialize ( settings );
                }
            }

        public static void UninitializeCef ()
            {
            Cef.Shutdown ();
            }

        private const String s_pathToCacheFolder = @"ChromiumWrapper";
        private const String s_cacheFolderName = @"BrowserCache";
        }
    }
