/*
 * Tests that call engine classes in-process. They check what LinkRequestRenderer writes and what
 * it rejects, that a form POST to the shared server leaves SSL3 cleared in the process-wide
 * protocol flags, and how ResultProcessor reads success, traces errors and rejects replies that
 * carry no status.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.Engine;
using Xunit;

namespace DLCTests
{
    public class EngineTests
    {
        [Theory]
        [InlineData("<metadata><old/></metadata>")]
        [InlineData("<metadata/>")]
        public void RendererWritesTheHeaderAndSkipsTheInputsOwn(string metadata)
        {
            // The '&' in MetaData checks that the header's metadata text is XML-escaped on output.
            var header = new ExchangeHeaderDesription { User = "u", Passwd = "p", Server = "s", Name = "N", Request = "save", MetaData = "m & n" };
            var output = new MemoryStream();

            new LinkRequestRenderer(header).Render(new MemoryStream(Encoding.UTF8.GetBytes(
                "<extdata user=\"x\">" + metadata + "<scheme name=\"old\"><row a=\"1\">v</row><row/></scheme></extdata>")), output, true);

            // The header's attributes and metadata replace the input's own, whether its metadata
            // was empty or held elements. The rows are copied with an empty element written as
            // "<row />". No form encoding is applied here, so the output reads as plain text.
            Assert.Equal("XMLData=<extdata user=\"u\" server=\"s\" passwd=\"p\"><metadata>m &amp; n</metadata>" +
                "<scheme name=\"N\" request=\"save\"><row a=\"1\">v</row><row /></scheme></extdata>", Encoding.UTF8.GetString(output.ToArray()));
        }

        [Fact]
        public void PostLeavesSsl3Off()
        {
            var header = new ExchangeHeaderDesription { User = "u", Passwd = "p", Name = "Ssl", Request = "save" };
            var pars = new ExchangeParams { WebServiceUrl = Dlc.Url, UseDefaultProxy = false };

            new WebServicePostInvoker(pars, new TraceHelper(), new LinkRequestRenderer(header)).Send(new MemoryStream(Encoding.UTF8.GetBytes("<row/>")));

            // SecurityProtocol is a static setting for the whole process, so checking it after one
            // send shows what the invoker left it at.
            Assert.Equal((SecurityProtocolType)0, ServicePointManager.SecurityProtocol & SecurityProtocolType.Ssl3);
        }

        [Theory]
        [InlineData(null, "N", "Missing user name")]
        [InlineData("u", "", "Missing scheme name")]
        public void RendererNeedsUserAndScheme(string user, string scheme, string message)
        {
            var header = new ExchangeHeaderDesription { User = user, Name = scheme };

            // The check happens in the constructor: a null user or an empty scheme name throws
            // before any rendering.
            Assert.Equal(message, Assert.Throws<ArgumentException>(() => new LinkRequestRenderer(header)).Message);
        }

        /// <summary>
        /// In the first case the escaped XML inside a string element is unwrapped and read, and
        /// success traces nothing. The second traces the message with its explanation in brackets.
        /// </summary>
        [Theory]
        [InlineData("<?xml version=\"1.0\"?><string xmlns=\"x\">&lt;extdata&gt;&lt;scheme success=\"true\"/&gt;&lt;/extdata&gt;</string>", true, "")]
        [InlineData("<extdata><scheme><error><message>M</message><explanation>E</explanation></error></scheme></extdata>", false, "M [E]")]
        [InlineData("<extdata><error><message>M</message></error></extdata>", false, "M")]
        public void ResultProcessorReadsSuccessAndErrors(string reply, bool success, string traced)
        {
            var trace = new TraceHelper();
            var writer = new StringWriter();
            trace.AddWriter(writer);

            ExchangeResult result = new ResultProcessor(trace).ProcessResult(reply);

            Assert.Equal(success, result.IsSuccessResult);
            Assert.Equal(traced, writer.ToString().Trim());
        }

        [Theory]
        [InlineData("<extdata><scheme name=\"s\"/></extdata>")]
        [InlineData("<extdata><scheme>")]
        public void ResultProcessorRejectsInvalidReplies(string reply)
        {
            // Both a scheme without a success attribute and malformed XML fail with the same
            // message prefix.
            Assert.StartsWith("Web service returns invalid status", Assert.Throws<Exception>(() => new ResultProcessor(new TraceHelper()).ProcessResult(reply)).Message);
        }
    }
}
