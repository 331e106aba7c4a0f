// Stand-in for the deliverables connector's services (servers not here), for examples/DmsClientHost:
//   DeliverablesServices.exe <URL> <blob folder>
// serves URL discovery, sign-in and the deliverables service at the URL (DeliverablesServices.cs), and at <URL>blobs/
// the blob storage of the packages' files: the folder's files by name (BlobService.cs). It signs in its user on this
// machine (the refresh token that the sign-in window leaves), prints each request and runs until it is ended. The
// connector finds it through the discovery address, the setting Features\Buddi\Uri.
namespace DeliverablesServices
{
    // inside the namespace: the class DeliverablesServices of the services' file (which the tests compile too, in
    // their namespaces) is found before this namespace of the same name
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Threading;
    using Bentley.Deliverables.Gateway.Tests;
    using Bentley.Deliverables.Tests;

    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 2 || !args[0].EndsWith("/"))
            {
                Console.Error.WriteLine("usage: DeliverablesServices.exe <URL ending with /> <blob folder>");
                return 1;
            }
            var requests = new List<string>();
            DeliverablesServices.SignIn();
            var server = DeliverablesServices.Serve(new LocalHttpServer(new Uri(args[0])));
            var answer = server.Respond;
            server.Respond = r =>
            {
                Console.WriteLine("{0} {1}", r.Method, r.Path);
                Console.Out.Flush();
                return answer(r);
            };
            BlobService.Start(path =>
            {
                string file = Path.Combine(args[1], Uri.UnescapeDataString(path.Substring("/blobs/".Length)));
                return File.Exists(file) ? File.ReadAllBytes(file) : null;
            }, args[0] + "blobs/", requests);
            Console.WriteLine("Serving the deliverables services at {0}, the files of {1} at {0}blobs/", args[0], args[1]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
