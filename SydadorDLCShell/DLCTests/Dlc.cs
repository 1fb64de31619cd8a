/*
 * Test helpers that run dlc.exe under mono as a child process and keep its exit code, standard
 * output and standard error. A single server, started in a static initializer, is shared by all
 * Dlc instances. Each instance gets a new temporary folder that serves as both working directory
 * and TEMP, so tests do not see each other's files. RecordingProxy is a small forward proxy that
 * logs each request head and relays bytes both ways to the loopback port named in the request
 * line.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using XDataLinkStub;

namespace DLCTests
{
    /// <summary>
    /// Runs dlc.exe in a folder of its own against the stand-in server, user "u", password "p".
    /// </summary>
    public class Dlc
    {
        /// <summary>
        /// C# runs static initializers in textual order, so the server is started before Url and
        /// RemoteUrl read it.
        /// </summary>
        static readonly XDataLinkServer Server = StartServer();
        public static readonly string Url = Server.Url;
        /// <summary>The server under a name that is not loopback, for the proxy's tests.</summary>
        public static readonly string RemoteUrl = Url.Replace("127.0.0.1", "xdatalink.test");

        public readonly string Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        public int Code;
        public string Out;
        public string Error;

        static XDataLinkServer StartServer()
        {
            var server = new XDataLinkServer(FreePort(), "u", "p");
            server.Start();
            return server;
        }

        public static int FreePort()
        {
            // Port 0 lets the system pick a free port; the listener is stopped at once so that the
            // caller can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public Dlc Run(params string[] args)
        {
            return RunWithInput(null, args);
        }

        public string HttpProxy;

        public Dlc RunWithInput(string input, params string[] args)
        {
            // Each argument is wrapped in double quotes, so an empty argument and one with spaces
            // arrive as single arguments; OptionParsing passes an empty one.
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(Path.GetDirectoryName(typeof(Dlc).Assembly.Location), "dlc.exe") + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                WorkingDirectory = Dir,
            };
            // A temporary file made through TEMP lands in the test folder, where
            // ExcelBookIsSentUnderItsSchemeAndItsTempFileDeleted checks that it is gone.
            info.EnvironmentVariables["TEMP"] = Dir;
            // A test that sets HttpProxy gives the child a system proxy; DirectSkipsTheSystemProxy
            // relies on this.
            info.EnvironmentVariables["http_proxy"] = HttpProxy;
            using (Process process = Process.Start(info))
            {
                // Both output pipes are drained asynchronously before input is written and the
                // process waited on, so a full pipe cannot block the child.
                var output = process.StandardOutput.ReadToEndAsync();
                var error = process.StandardError.ReadToEndAsync();
                process.StandardInput.Write(input ?? "");
                // Closing standard input gives the child end of input, which -stdin needs in order
                // to finish reading.
                process.StandardInput.Close();
                process.WaitForExit();
                Code = process.ExitCode;
                Out = output.Result;
                Error = error.Result;
            }
            return this;
        }

        /// <summary>Writes a request file: extdata with metadata and one scheme holding the data.</summary>
        public string Request(string file, string scheme, string request, string data = "", string passwd = "p")
        {
            // The default password "p" matches the server's; tests pass "wrong" to provoke an
            // access error or to check the -p override.
            File.WriteAllText(Path.Combine(Dir, file), string.Format(
                "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<extdata user=\"u\" passwd=\"{0}\" server=\"s\">\n  <metadata>about</metadata>\n" +
                "  <scheme name=\"{1}\" request=\"{2}\">{3}</scheme>\n</extdata>", passwd, scheme, request, data));
            return file;
        }

        /// <summary>What the server holds for the scheme, as the reply of a load request.</summary>
        public string Load(string scheme)
        {
            // Each call overwrites load.xml in the test folder and returns the reply flattened.
            return Flat(Run("-url", Url, "-in", Request("load.xml", scheme, "load")).Out);
        }

        public static string Flat(string xml)
        {
            // Formatting is removed so tests can match substrings without regard to indentation or
            // line breaks.
            return System.Xml.Linq.XElement.Parse(xml).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
        }
    }

    /// <summary>
    /// An HTTP proxy on loopback that records the head of each request and forwards it.
    /// </summary>
    public class RecordingProxy
    {
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        public readonly List<string> Heads = new List<string>();

        public RecordingProxy()
        {
            _listener.Start();
            // The accept loop and each connection run on background threads, so they never keep
            // the test process alive.
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client = _listener.AcceptTcpClient();
                    new Thread(() => Forward(client)) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        public string Address
        {
            get { return "127.0.0.1:" + ((IPEndPoint)_listener.LocalEndpoint).Port; }
        }

        void Forward(TcpClient client)
        {
            using (client)
            {
                NetworkStream inbound = client.GetStream();
                var head = new StringBuilder();
                // Bytes are read one at a time up to the blank line that ends the head, so the
                // body stays unread in the stream for the relay below.
                for (int b; !head.ToString().EndsWith("\r\n\r\n") && (b = inbound.ReadByte()) >= 0; )
                {
                    head.Append((char)b);
                }
                lock (Heads) Heads.Add(head.ToString());

                // Loopback URLs bypass a proxy, so the tests name another host; it is served on loopback.
                var uri = new Uri(head.ToString().Split(' ')[1]);
                using (var origin = new TcpClient("127.0.0.1", uri.Port))
                {
                    NetworkStream outbound = origin.GetStream();
                    // Every "host:" in the head, in both the absolute request-line URI and the
                    // Host header, is rewritten to loopback with the same port.
                    byte[] bytes = Encoding.ASCII.GetBytes(head.ToString().Replace(uri.Host + ":", "127.0.0.1:"));
                    outbound.Write(bytes, 0, bytes.Length);
                    // Client-to-server copying runs on its own thread and server-to-client on this
                    // one. When that copy ends, the using blocks close both sockets, and the
                    // resulting IOException in the other copy is ignored.
                    new Thread(() => { try { inbound.CopyTo(outbound); } catch (IOException) { } }) { IsBackground = true }.Start();
                    outbound.CopyTo(inbound);
                }
            }
        }
    }
}
