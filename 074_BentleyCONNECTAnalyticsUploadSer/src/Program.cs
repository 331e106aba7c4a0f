/*
 * With -console as the first argument, starts the upload engine in this process and blocks
 * forever; otherwise hands the service to the Windows service controller.
 */
using System.ServiceProcess;

namespace Bentley.CONNECT.Analytics.UploadService
{
    internal static class Program
        {
        private static void Main (string[] args)
            {
            if (args.Length > 0 && args[0] == "-console")
                {
                var engine = new UploadEngine ();
                engine.Start ();

                System.Threading.Thread.Sleep (-1);
                }
            else
                {
                ServiceBase.Run (new ServiceBase[] { new UploadService () });
                }
            }
        }
    }
