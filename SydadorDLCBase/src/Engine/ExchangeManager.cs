/*
 * Runs one exchange from the command-line settings. A header is read from the -in file and
 * overridden by command-line values. The data come from a -data file, an Excel export, standard
 * input or the -in file itself, in that order of preference. They go out through a SOAP or a form
 * POST invoker that renders them under the header. ResultProcessor reads the reply, which is then
 * saved to -out or standard output, and its success flag is returned. A temporary file made by the
 * Excel export is deleted even when sending throws.
 */
using System;
using System.IO;
using System.Xml;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.ExcelExporterOXML;
using Sydador.DLC.Base.XlsXmlData;

namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Carries out one exchange: builds the request header, sends the data to the web service
    /// and saves its reply.
    /// </summary>
    public class ExchangeManager
    {
        private readonly ExchangeParams _pars;
        private readonly TraceHelper _trace;

        public ExchangeManager(ExchangeParams pars, TraceHelper trace)
        {
            _pars = pars;
            _trace = trace;
        }

        /// <returns>True when the reply says success.</returns>
        public bool DoExchangeSave()
        {
            // Checked before any file is opened, so a missing URL fails before any input is read.
            if (string.IsNullOrEmpty(_pars.WebServiceUrl))
            {
                throw new DLCException("Missing web service URL (-url)");
            }

            ExchangeHeaderDesription header = ReadHeader();
            string dataFile = _pars.DataFile;
            string tempFile = null;
            try
            {
                if (!string.IsNullOrEmpty(_pars.ExcelDataFile))
                {
                    // The export gives a temporary XML file and the scheme name found in the book.
                    // Its file replaces any -data file as the data source.
                    ExcellProcessResult excel = new ExcelExporterOxml(_trace).DoXmlExport(_pars.ExcelDataFile);
                    dataFile = tempFile = excel.Path;
                    // The book's scheme is used only when -scheme is absent; otherwise ReadHeader
                    // has already set the name from -scheme.
                    if (string.IsNullOrEmpty(_pars.DataScheme))
                    {
                        header.Name = excel.Scheme;
                    }
                }

                using (Stream data = OpenData(dataFile))
                {
                    IRequestRenderer renderer = new LinkRequestRenderer(header);
                    // -soap picks the SOAP invoker and anything else the form POST one. Both get
                    // the same renderer, which wraps the data in the header.
                    IWebServiceInvoker invoker = _pars.UseSoap
                        ? (IWebServiceInvoker)new WebServiceSoapInvoker(_pars, _trace, renderer)
                        : new WebServicePostInvoker(_pars, _trace, renderer);

                    // ProcessResult throws on a reply with no valid status, so in that case no
                    // reply is saved and nothing is returned.
                    ExchangeResult result = new ResultProcessor(_trace).ProcessResult(invoker.Send(data));
                    SaveReply(result.ResultDoc);
                    _trace.Show(result.IsSuccessResult ? "Exchange succeeded" : "Exchange failed");
                    return result.IsSuccessResult;
                }
            }
            finally
            {
                // The exporter leaves its temporary file to the caller.
                if (tempFile != null)
                {
                    // Reached on both success and exception, because it sits in the finally block.
                    File.Delete(tempFile);
                }
            }
        }

        /// <summary>
        /// The header of the -in file (extdata, metadata and scheme), overridden by the command line.
        /// </summary>
        private ExchangeHeaderDesription ReadHeader()
        {
            var header = new ExchangeHeaderDesription();
            if (!string.IsNullOrEmpty(_pars.InputFile))
            {
                using (XmlReader reader = XmlReader.Create(_pars.InputFile))
                {
                    // Skips the XML declaration and other prolog, so the loop starts on the root
                    // element.
                    reader.MoveToContent();
                    while (!reader.EOF)
                    {
                        if (reader.NodeType == XmlNodeType.Element && reader.Name == "metadata")
                        {
                            // ReadNode consumes the whole element and leaves the reader after it,
                            // so the continue skips the Read below, which would otherwise skip one
                            // more node. Only the text is kept: "<metadata><old/></metadata>"
                            // yields an empty string.
                            header.MetaData = new XmlDocument().ReadNode(reader).InnerText;
                            continue;
                        }
                        if (reader.NodeType == XmlNodeType.Element && reader.Name == "extdata")
                        {
                            header.User = reader.GetAttribute("user");
                            header.Passwd = reader.GetAttribute("passwd");
                            header.Server = reader.GetAttribute("server");
                        }
                        else if (reader.NodeType == XmlNodeType.Element && reader.Name == "scheme")
                        {
                            header.Name = reader.GetAttribute("name");
                            header.Request = reader.GetAttribute("request");
                            // Reading stops at scheme once its attributes are taken, and the
                            // scheme's content is never read here.
                            break;
                        }
                        reader.Read();
                    }
                }
            }

            // ?? tests only for null, so a value given on the command line wins even when it is an
            // empty string.
            header.User = _pars.UserName ?? header.User;
            header.Passwd = _pars.Password ?? header.Passwd;
            header.Server = _pars.ServerName ?? header.Server;
            header.Name = _pars.DataScheme ?? header.Name;
            return header;
        }

        /// <summary>
        /// An explicit data file comes first, then standard input, then the -in file, which then
        /// supplies both the header and the data.
        /// </summary>
        private Stream OpenData(string dataFile)
        {
            if (!string.IsNullOrEmpty(dataFile))
            {
                return File.OpenRead(dataFile);
            }
            if (_pars.UseStdIn)
            {
                return Console.OpenStandardInput();
            }
            if (!string.IsNullOrEmpty(_pars.InputFile))
            {
                return File.OpenRead(_pars.InputFile);
            }
            throw new DLCException("Missing input data (-in, -data, -excel or -stdin)");
        }

        /// <summary>
        /// Saves the reply to the -out file, or else writes it to standard output.
        /// </summary>
        private void SaveReply(XmlDocument reply)
        {
            if (!string.IsNullOrEmpty(_pars.OutputFile))
            {
                reply.Save(_pars.OutputFile);
                _trace.Show("Reply saved to {0}", _pars.OutputFile);
            }
            else
            {
                // The reply goes to standard output, followed by a newline and a flush so it is
                // complete there. Traces go to their writers and never to standard output.
                reply.Save(Console.Out);
                Console.Out.WriteLine();
                Console.Out.Flush();
            }
        }
    }
}
