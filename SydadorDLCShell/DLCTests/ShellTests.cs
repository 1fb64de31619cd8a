/*
 * End-to-end tests that run dlc.exe through Dlc and check its exit code, its trace on standard
 * error, its reply on standard output and, through a load request, what the server stored. They
 * cover help and option parsing, command-line overrides of the header, error replies, timeouts,
 * the -data, -excel and -stdin sources, SOAP and POST through a proxy with and without
 * compression, -direct, where reply and trace go, and -ssldiag against an openssl server.
 */
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Xml.Linq;
using Xunit;

namespace DLCTests
{
    /// <summary>
    /// One test a job of dlc.exe, run as a process against the stand-in server.
    /// </summary>
    public class ShellTests
    {
        /// <summary>
        /// Holds '&amp;', quotes, '+', '%', spaces and non-ASCII letters, so every branch of the
        /// form encoding runs and the data must reach the server unchanged.
        /// </summary>
        const string Data = "<item><code>1</code><name>Tea &amp; \"milk\" + 100% Кофе</name></item>";

        [Fact]
        public void HelpAndUnknownOptionsExitOne()
        {
            var dlc = new Dlc();

            // Help exits with 1 and prints the banner and usage to standard error; -nologo drops
            // the banner.
            Assert.Equal(1, dlc.Run("-?").Code);
            Assert.Contains("Sydador xDataLink Connect", dlc.Error);
            Assert.Contains("Usage:  dlc.exe", dlc.Error);

            Assert.Equal(1, dlc.Run("-nologo", "-help").Code);
            Assert.DoesNotContain("Sydador xDataLink Connect", dlc.Error);
            Assert.Contains("Usage:  dlc.exe", dlc.Error);

            Assert.Equal(1, dlc.Run("-nologo", "-bogus").Code);
            Assert.Contains("Unexpected argument: -bogus", dlc.Error);
        }

        [Fact]
        public void RequestFileIsSentWithCommandLineOverridesAndReplySaved()
        {
            var dlc = new Dlc();
            // The file holds a wrong password and scheme "Other"; -p and -scheme override both, so
            // the save succeeds under "Post".
            dlc.Request("save.xml", "Other", "save", Data, passwd: "wrong");

            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-in", "save.xml", "-p", "p", "-scheme", "Post", "-out", "reply.xml").Code);

            Assert.Equal("true", XElement.Load(Path.Combine(dlc.Dir, "reply.xml")).Element("scheme").Attribute("success").Value);
            Assert.Contains(Data, dlc.Load("Post"));
        }

        [Fact]
        public void ErrorReplyIsTracedAndExitsOne()
        {
            var dlc = new Dlc();

            // The wrong password stays in use, so the server answers with an error that is traced
            // as message [explanation], and the exit code is 1.
            Assert.Equal(1, dlc.Run("-url", Dlc.Url, "-in", dlc.Request("save.xml", "Denied", "save", Data, passwd: "wrong")).Code);
            Assert.Contains("Access denied [Wrong user name or password]", dlc.Error);
        }

        [Fact]
        public void TimeoutEndsARequestThatGetsNoReply()
        {
            // The listener is never asked to accept, so connections are made but no reply ever
            // comes. A one-second timeout must end the run well inside 20 seconds, far below the
            // one-hour default.
            var silent = new TcpListener(System.Net.IPAddress.Loopback, 0);
            silent.Start();
            var dlc = new Dlc();
            var clock = Stopwatch.StartNew();

            dlc.Run("-url", "http://127.0.0.1:" + ((System.Net.IPEndPoint)silent.LocalEndpoint).Port, "-in", dlc.Request("r.xml", "S", "save"), "-timeout", "1");

            Assert.Equal(1, dlc.Code);
            Assert.Contains("timed out", dlc.Error);
            Assert.True(clock.Elapsed.TotalSeconds < 20);
            silent.Stop();
        }

        [Fact]
        public void DataFileGivesTheDataAndInFileTheHeader()
        {
            var dlc = new Dlc();
            // The data inside the -in file are ignored when -data is given; only the header comes
            // from header.xml.
            dlc.Request("header.xml", "DataFile", "save", "<ignored/>");
            File.WriteAllText(Path.Combine(dlc.Dir, "data.xml"), "<list><row>1</row></list>");

            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-in", "header.xml", "-data", "data.xml").Code);

            Assert.Contains("<scheme name=\"DataFile\" success=\"true\" count=\"1\"><list><row>1</row></list></scheme>", dlc.Load("DataFile"));
        }

        [Fact]
        public void ExcelBookIsSentUnderItsSchemeAndItsTempFileDeleted()
        {
            var dlc = new Dlc();
            Workbook.Build(Path.Combine(dlc.Dir, "book.xlsx"));

            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-excel", "book.xlsx", "-u", "u", "-p", "p").Code);

            // No XML file is left in the folder, which is also TEMP, so the export's temporary
            // file was deleted. The scheme "Goods" comes from the workbook.
            Assert.Empty(Directory.GetFiles(dlc.Dir, "*.xml"));
            Assert.Contains("<Row><Code>2</Code>", dlc.Load("Goods"));
        }

        [Fact]
        public void StdinGivesTheData()
        {
            var dlc = new Dlc();

            // With no -in file, the header comes entirely from the command line and the data from
            // standard input.
            Assert.Equal(0, dlc.RunWithInput(Data, "-url", Dlc.Url, "-stdin", "-u", "u", "-p", "p", "-scheme", "Stdin").Code);

            Assert.Contains(Data, dlc.Load("Stdin"));
        }

        [Fact]
        public void SoapAndPostGoThroughProxyGzippedUnlessDc()
        {
            var proxy = new RecordingProxy();
            var dlc = new Dlc();
            dlc.Request("save.xml", "Soap", "save", Data);

            // Four runs go through the proxy: a SOAP save, a SOAP load with -dc, a POST save and a
            // POST save with -dc. RemoteUrl avoids the loopback bypass so that the proxy is used.
            Assert.Equal(0, dlc.Run("-url", Dlc.RemoteUrl, "-in", "save.xml", "-proxy", proxy.Address, "-soap").Code);
            Assert.Equal(0, dlc.Run("-url", Dlc.RemoteUrl, "-in", dlc.Request("load.xml", "Soap", "load"), "-proxy", proxy.Address, "-soap", "-dc").Code);
            Assert.Contains(Data, Dlc.Flat(dlc.Out));
            Assert.Equal(0, dlc.Run("-url", Dlc.RemoteUrl, "-in", "save.xml", "-proxy", proxy.Address).Code);
            Assert.Equal(0, dlc.Run("-url", Dlc.RemoteUrl, "-in", "save.xml", "-proxy", proxy.Address, "-dc").Code);

            Assert.Equal(4, proxy.Heads.Count);
            // SOAP posts to the service URL itself with a SOAPAction header, while POST appends
            // "/Request" to it.
            Assert.StartsWith("POST " + Dlc.RemoteUrl + " ", proxy.Heads[0]);
            Assert.Contains("SOAPAction: \"http://www.sydador.example/xDataLink/Request\"", proxy.Heads[0]);
            Assert.StartsWith("POST " + Dlc.RemoteUrl + "/Request ", proxy.Heads[2]);
            // Compression is on by default in both modes, and -dc removes the Content-Encoding
            // header in each.
            Assert.Contains("Content-Encoding: gzip", proxy.Heads[0]);
            Assert.DoesNotContain("Content-Encoding", proxy.Heads[1]);
            Assert.Contains("Content-Encoding: gzip", proxy.Heads[2]);
            Assert.DoesNotContain("Content-Encoding", proxy.Heads[3]);
        }

        [Fact]
        public void DirectSkipsTheSystemProxy()
        {
            var proxy = new RecordingProxy();
            var dlc = new Dlc { HttpProxy = "http://" + proxy.Address };
            dlc.Request("save.xml", "Direct", "save");

            Assert.Equal(0, dlc.Run("-url", Dlc.RemoteUrl, "-in", "save.xml").Code);
            // With -direct the system proxy is skipped, so the test host name must be reached
            // directly, and the run exits with 1; only the first run's head is recorded.
            Assert.Equal(1, dlc.Run("-url", Dlc.RemoteUrl, "-in", "save.xml", "-direct").Code);

            Assert.Single(proxy.Heads);
        }

        [Fact]
        public void ReplyGoesToStdoutAndTraceToConsoleLogOrNowhere()
        {
            var dlc = new Dlc();
            dlc.Request("save.xml", "Trace", "save");

            // The reply goes to standard output and the banner and trace to standard error.
            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-in", "save.xml").Code);
            Assert.Equal("true", XElement.Parse(dlc.Out).Element("scheme").Attribute("success").Value);
            Assert.Contains("Sydador xDataLink Connect", dlc.Error);
            Assert.Contains("Exchange succeeded", dlc.Error);

            // -log moves the trace into the file, and -silent leaves standard error empty on
            // success.
            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-in", "save.xml", "-log", "trace.log").Code);
            Assert.DoesNotContain("Exchange succeeded", dlc.Error);
            Assert.Contains("Exchange succeeded", File.ReadAllText(Path.Combine(dlc.Dir, "trace.log")));

            Assert.Equal(0, dlc.Run("-url", Dlc.Url, "-in", "save.xml", "-silent").Code);
            Assert.Equal("", dlc.Error);
        }

        [Fact]
        public void SslDiagTracesTheVersionsTheServerAccepts()
        {
            var dlc = new Dlc();
            int port = Dlc.FreePort();
            // Makes a self-signed certificate for an openssl server that accepts TLS 1.2 only.
            Process.Start(new ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -subj /CN=localhost")
            { WorkingDirectory = dlc.Dir, UseShellExecute = false, RedirectStandardError = true }).WaitForExit();
            using (Process server = Process.Start(new ProcessStartInfo("openssl", "s_server -tls1_2 -www -cert cert.pem -key key.pem -accept " + port)
            { WorkingDirectory = dlc.Dir, UseShellExecute = false, RedirectStandardOutput = true }))
            {
                // Polls every 100 ms, for up to ten seconds, until the server accepts connections.
                for (int wait = 0; wait < 100 && !Accepts(port); wait++) Thread.Sleep(100);
                // The exchange itself may fail; only the traced list of SSL versions is checked.
                dlc.Run("-url", "https://127.0.0.1:" + port + "/xDataLink.asmx", "-in", dlc.Request("r.xml", "S", "load"), "-ssldiag", "-timeout", "1");
                server.Kill();
            }

            // The trailing newline proves that TLSv1.2 is the only version listed.
            Assert.Contains("Available SSL versions: TLSv1.2" + System.Environment.NewLine, dlc.Error);
        }

        static bool Accepts(int port)
        {
            try
            {
                // A connection that opens and closes at once shows the port is listening; a
                // SocketException means it is not yet.
                new TcpClient("127.0.0.1", port).Close();
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }

        [Fact]
        public void OptionParsing()
        {
            var dlc = new Dlc();
            dlc.Request("save.xml", "Options", "save");

            // A value that starts with '-' is taken for the next option, so -url stays unset.
            Assert.Equal(1, dlc.Run("-url", "-in", "save.xml").Code);
            Assert.Contains("Missing web service URL", dlc.Error);

            // A non-numeric timeout surfaces as a FormatException on standard error with exit code
            // 1.
            Assert.Equal(1, dlc.Run("-url", Dlc.Url, "-in", "save.xml", "-timeout", "soon").Code);
            Assert.Contains("FormatException", dlc.Error);

            // Options are accepted with '/' in any letter case, and a trailing empty argument is
            // tolerated.
            Assert.Equal(0, dlc.Run("/URL", Dlc.Url, "/In", "save.xml", "/NOLOGO", "").Code);
            Assert.DoesNotContain("Sydador xDataLink Connect", dlc.Error);
        }
    }
}
