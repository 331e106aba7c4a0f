/*
 * Persists each window's size and maximized state, plus a per-key time of the last shown warning,
 * in the Windows registry under the positions path from the callback handler, and reads a
 * machine-wide developer-tools flag. Registry.SetValue stores doubles, bools and longs as string
 * values, so the window and warning readers cast with as string and parse with TryParse.
 * SaveWindowSize pairs with ReadWindowSize on the same windowName path, and
 * WriteLastWarningDisplayedTime pairs with ReadLastWarningDisplayedPeriod on the same key path.
 * Each method catches SecurityException around its registry access and degrades quietly or logs.
 */
using System;
using System.Security;
using System.Windows;
using Bentley.Deliverables.Common.DependencyInjection;
using static Bentley.Deliverables.WebUI.PWCallbacks.NativeCallbackHandler;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;

namespace Bentley.Deliverables.WebUI.Dialogs
{
    internal static class RegistryHelper
    {
        /// <summary>
        /// Warning times sit under the positions path in this subkey, with one further subkey per
        /// caller key.
        /// </summary>
        private const string c_warningSettingsSubkey = "ServerWarning";
        private const string c_warningSettingsName = "lastTime";

        public static void SaveWindowSize(string windowName, Window window)
        {
            // Do not save window size if we are not able to write to the registry.
            // Or on any other error stop further processing as well.
            string registryRoot = CallbackHandler.GetRegistryKeyPositionsPath();
            // windowName is appended with no separator added here, giving each window its own key.
            registryRoot += windowName;
            try
            {
                double width = window.Width;
                double height = window.Height;
                if (window.WindowState == WindowState.Minimized)
                {
                    // We don't want want to store the minimized sized, because it confuses the user if it happens...
                    width = window.RestoreBounds.Width;
                    height = window.RestoreBounds.Height;
                }
                // A double is stored as a string, e.g. 812.5 becomes "812.5", which ReadWindowSize
                // parses back.
                Registry.SetValue(registryRoot, "width", width);
                Registry.SetValue(registryRoot, "height", height);
                // Stored as "True" or "False" so that bool.TryParse in ReadWindowSize accepts it.
                Registry.SetValue(registryRoot, "maximized", window.WindowState == WindowState.Maximized);
            }
            catch (SecurityException)
            {
                // We can't store into registry, so we won't get the window size.
            }
        }

        /// <summary>
        /// For key "abc" this is the positions path plus "ServerWarning\abc", shared by the read
        /// and write methods.
        /// </summary>
        private static string GetAnnouncementLastTimeRegistryPath(string key) => CallbackHandler.GetRegistryKeyPositionsPath() + $"{c_warningSettingsSubkey}\\{key}";

        /// <summary>
        /// Returns the time elapsed since the warning for key was last recorded, or null when
        /// nothing usable is stored or the registry can't be read.
        /// </summary>
        public static TimeSpan? ReadLastWarningDisplayedPeriod(string key)
        {
            var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<DateTime>>();
            using var scope = logger.BeginScope(nameof(ReadLastWarningDisplayedPeriod));
            string registryKey = GetAnnouncementLastTimeRegistryPath(key);
            try
            {
                // GetValue yields null for a missing key or value, which fails the cast and the
                // parse; zero or negative ticks are rejected too.
                if (long.TryParse(Registry.GetValue(registryKey, c_warningSettingsName, null) as string, out long rawData) && rawData > 0)
                {
                    // The ticks were written from DateTime.UtcNow, so a value written three hours
                    // ago gives about 03:00:00.
                    return DateTime.UtcNow - new DateTime(rawData);
                }
            }
            catch (SecurityException e)
            {
                // In this case we just display the warning every time.
                logger.LogWarning(e, "Error reading registry");
            }

            return null;
        }

        public static void WriteLastWarningDisplayedTime(string key)
        {
            var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<DateTime>>();
            using var scope = logger.BeginScope(nameof(WriteLastWarningDisplayedTime));
            string registryKey = GetAnnouncementLastTimeRegistryPath(key);
            try
            {
                // The long is stored as a string value, which the reader parses with
                // long.TryParse.
                Registry.SetValue(registryKey, c_warningSettingsName, DateTime.UtcNow.Ticks);
            }
            catch (SecurityException e)
            {
                // We won't store the value, so the warning will be displayed every time...
                logger.LogWarning(e, "When writing registry value");
            }
        }

        /// <summary>
        /// Missing or unparsable dimensions fall back to defaultWidth and defaultHeight; a null
        /// default leaves that dimension unchanged.
        /// </summary>
        public static void ReadWindowSize(string windowName, Window window, double? defaultWidth, double? defaultHeight)
        {
            string registryRoot = CallbackHandler.GetRegistryKeyPositionsPath();
            registryRoot += windowName;
            string dataWidth, dataHeight;
            string dataMaximized;
            try
            {
                dataWidth = Registry.GetValue(registryRoot, "width", null) as string;
                dataHeight = Registry.GetValue(registryRoot, "height", null) as string;
                dataMaximized = Registry.GetValue(registryRoot, "maximized", null) as string;
            }
            catch (SecurityException e)
            {
                // The logger is resolved only on this path; returning leaves the window untouched,
                // defaults included.
                var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<SecurityException>>();
                using var scope = logger.BeginScope(nameof(ReadWindowSize));
                logger.LogError(e, "When reading registry");
                return;
            }

            if (dataWidth != null && double.TryParse(dataWidth, out double width))
            {
                window.Width = width;
            }
            else if (defaultWidth != null)
            {
                window.Width = (double)defaultWidth;
            }

            if (dataHeight != null && double.TryParse(dataHeight, out double height))
            {
                window.Height = height;
            }
            else if (defaultHeight != null)
            {
                window.Height = (double)defaultHeight;
            }

            // Without a stored flag, WindowState is not changed.
            if (dataMaximized != null && bool.TryParse(dataMaximized, out bool maximized))
            {
                window.WindowState = maximized ? WindowState.Maximized : WindowState.Normal;
            }
        }

        public static bool IsDeveloperToolsAvailable()
        {
            try
            {
                // ToString lets a string or numeric value be tried, but anything bool.TryParse
                // rejects, such as a number 1, counts as false.
                object val = Registry.GetValue(
                    @"HKEY_LOCAL_MACHINE\SOFTWARE\Bentley\ProjectWise Deliverables Management connector for ProjectWise",
                    "DevTools",
                    null);
                return val != null && bool.TryParse(val.ToString(), out bool res) ? res : false;
            }
            catch (SecurityException)
            {
                return false;
            }
        }
    }
}
