/*
 * Runs a WCF client call end to end: an EchoService is hosted over net.tcp, a relay node pointing
 * at it is written into the PWModule assembly's config, and DmsServer answers on a local HTTP
 * listener whose address goes into DMS_WCF_SERVER. Each TransportTests instance sets the
 * environment, opens the service and rewrites the config in its constructor, then restores the
 * config and closes everything in Dispose. Parallel test runs are turned off for the assembly
 * because the tests share process environment variables and a single config file.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.ProjectWise.WCF.PWTransport.Tests
{
    [ServiceContract(Namespace = "urn:test")]
    public interface IEcho
    {
        [OperationContract]
        string Echo(string text);
    }

    /// <summary>
    /// InstanceContextMode.Single is required because the host is built from a ready EchoService
    /// instance rather than from a type, and WCF refuses an instance-based host in any other mode.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class EchoService : IEcho
    {
        public string Echo(string text)
        {
            return "echo: " + text;
        }
    }

    /// <summary>
    /// The DMS server's side for the tests: a local HTTP listener that the native transport stand-in (libwcfapicl.so,
    /// DMS_WCF_SERVER) posts the client's requests to, answered by the relay (PWModule.ProcessRequest), which forwards
    /// them to the services its configuration names.
    /// </summary>
    public sealed class DmsServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        public readonly string Address;

        public DmsServer()
        {
            // Address is host and port with no scheme, which is the form DMS_WCF_SERVER receives.
            int port = FreePort();
            Address = "127.0.0.1:" + port;
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Gets an unused loopback port by binding to port 0, reading the number the OS assigned
        /// and releasing it so the caller can bind it.
        /// </summary>
        public static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private void Serve()
        {
            // Requests are handled one at a time on this background thread; closing the listener
            // in Dispose makes GetContext throw, which ends the loop.
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                // The session id comes from the X-DMS-Session header and keys both the relayed
                // request and the closing of channels.
                ulong session = ulong.Parse(context.Request.Headers["X-DMS-Session"]);
                MemoryStream body = new MemoryStream();
                context.Request.InputStream.CopyTo(body);
                byte[] answer = new byte[0];
                try
                {
                    // The /send path carries a client request into the relay and returns its reply
                    // bytes; any other path closes the session's channels and answers with an
                    // empty body.
                    if (context.Request.Url.AbsolutePath == "/send")
                        answer = new PWModule("alice").ProcessRequest(session, body.ToArray(), new Version(10, 0, 0, 0));
                    else
                        PWModule.CloseChannelsForSession(session);
                }
                catch (Exception)
                {
                    // A relay failure is answered with HTTP 500 and an empty body, since answer is
                    // still the empty array.
                    context.Response.StatusCode = 500;
                }
                context.Response.OutputStream.Write(answer, 0, answer.Length);
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }

    public sealed class TransportTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "pwt-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The config read by the PWModule assembly lies next to it as the assembly path plus
        /// .config, and the tests edit it in place.
        /// </summary>
        private readonly string config = typeof(PWModule).Assembly.Location + ".config";
        private readonly string shippedConfig;
        private readonly DmsServer server = new DmsServer();
        private readonly ServiceHost service;
        private readonly Uri target;

        public TransportTests()
        {
            Directory.CreateDirectory(dir);   // the DMS client's data source: its session is open
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", dir);
            Environment.SetEnvironmentVariable("DMS_WCF_SERVER", server.Address);

            // A second free port for the echo service's net.tcp endpoint, with security off to
            // match the relay binding written below.
            target = new Uri("net.tcp://127.0.0.1:" + DmsServer.FreePort() + "/echo");
            service = new ServiceHost(new EchoService());
            service.AddServiceEndpoint(typeof(IEcho), new NetTcpBinding(SecurityMode.None), target);
            service.Open();

            shippedConfig = File.ReadAllText(config);
            File.WriteAllText(config, shippedConfig
                .Replace("<RelayNodes />", "<RelayNodes><RelayNode relayUri=\"pw://relay/echo\" targetUri=\"" + target +
                         "\" binding=\"netTcpBinding\" bindingConfiguration=\"relay\" /></RelayNodes>")
                .Replace("</configuration>", "<system.serviceModel><bindings><netTcpBinding><binding name=\"relay\"><security mode=\"None\" />" +
                         "</binding></netTcpBinding></bindings></system.serviceModel></configuration>"));
            File.SetLastWriteTime(config, DateTime.Now.AddSeconds(1));
        }

        public void Dispose()
        {
            // Restores the shipped text so the next test starts again from the empty RelayNodes
            // element.
            File.WriteAllText(config, shippedConfig);
            service.Close();
            server.Dispose();
            Directory.Delete(dir, true);
        }

        [Fact]
        public void ClientCallTravelsOverTheDmsSessionThroughTheRelayToTheService()
        {
            ChannelFactory<IEcho> factory = new ChannelFactory<IEcho>(new PWBinding(), new EndpointAddress("pw://relay/echo"));
            IEcho echo = factory.CreateChannel();
            Assert.Equal("echo: hello", echo.Echo("hello"));
            ((IClientChannel)echo).Close();
            factory.Close();
        }

        [Fact]
        public void RequestForAnAddressNoRelayNodeNamesComesBackAsAFault()
        {
            ChannelFactory<IEcho> factory = new ChannelFactory<IEcho>(new PWBinding(), new EndpointAddress("pw://relay/elsewhere"));
            IEcho echo = factory.CreateChannel();
            FaultException fault = Assert.Throws<FaultException>(() => echo.Echo("hello"));
            Assert.Contains("pw://relay/elsewhere", fault.Message);
            factory.Abort();
        }
    }
}
