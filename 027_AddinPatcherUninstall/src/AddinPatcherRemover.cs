/*
 * Silently uninstalls the Windows Installer package given as the first command-line argument,
 * waiting for msiexec to finish and ignoring any failure.
 */
using System;

namespace AddinPatcher_Uninstall
{
    class AddinPatcherRemover
    {
        static void Main(string[] args)
        {
            // With no argument there is nothing to remove, so it exits at once.
            if (args.Length == 0)
            {
                return;
            }
            try
            {
                // Quotes are stripped so the argument stays one quoted token.
                var p = new System.Diagnostics.Process
                {
                    StartInfo =
                    {
                        FileName = "msiexec.exe",
                        Arguments = "/qn /x \"" + args[0].Replace("\"", "") + "\""
                    }
                };
                p.Start();
                p.WaitForExit();
            }
            catch (Exception)
            {
            }

        }
    }
}
