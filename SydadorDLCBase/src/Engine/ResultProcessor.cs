/*
 * Turns the raw string returned by the web service into an ExchangeResult. ProcessResult parses
 * the text, unwraps a document carried as text inside a second top-level 'string' node, and then
 * looks for a scheme marked success='true'. Failing that, GetErrorData reads message and
 * explanation from an error element, and TraceError writes them to the shared TraceHelper. A
 * response that is neither a success nor carries error text ends in an exception holding the raw
 * response.
 */
using System;
using System.Xml;
using Sydador.DLC.Base.Common;

namespace Sydador.DLC.Base.Engine
{
    public class ResultProcessor
    {
        private readonly TraceHelper _trace;

        public ResultProcessor(TraceHelper trace)
        {
            _trace = trace;
        }

        internal ExchangeResult ProcessResult(string xmlResponse)
        {
            if (string.IsNullOrEmpty(xmlResponse))
            {
                throw new ArgumentException("XML response is null or empty");
            }

            try
            {
                XmlDocument resultDoc = new XmlDocument();                
                resultDoc.XmlResolver = null;
                // The resolver is cleared so no external DTDs or entities are fetched while
                // parsing. An XmlException here or in the inner parse is only traced, and the
                // method then ends in the generic exception at the bottom.
                resultDoc.LoadXml(xmlResponse);

                ErrorData errorData;

                // Example: '<?xml version="1.0"?><string>&lt;extdata&gt;...</string>' has the
                // declaration as child 0 and the string element as child 1, whose text is parsed
                // again as the real result.
                if (resultDoc.ChildNodes.Count > 1)
                {
                    XmlNode node = resultDoc.ChildNodes[1];
                    if (node != null &&  node.Name == "string")
                    {                     
                        resultDoc = new XmlDocument();
                        resultDoc.XmlResolver = null;
                        resultDoc.LoadXml(node.InnerText);
                    }
                }

                // Success takes priority, so an error element next to success='true' is ignored.
                if (IsSuccessResult(resultDoc))
                {
                    return new ExchangeResult(true, resultDoc);
                }
                errorData = GetErrorData(resultDoc);
                // An error element with neither message nor explanation text counts as empty and
                // falls through to the exception below, as does a response with no error element
                // at all.
                if (!errorData.IsEmpty)
                {
                    return new ExchangeResult(false, resultDoc, errorData);
                }
            }
            catch (XmlException exc)
            {
                _trace.Show("XML exception: {0}", exc.Message);
            }

            throw new Exception(string.Format("Web service returns invalid status: {0}", xmlResponse));
        }

        private bool IsSuccessResult(XmlDocument resultDocument)
        {
            XmlNode successStatusNode = resultDocument.SelectSingleNode("//extdata/scheme[@success='true']");
            if (successStatusNode != null)
            {
                return true;
            }
            return false;
        }

        private ErrorData GetErrorData(XmlDocument resultDocument)
        {
            ErrorData errorData = new ErrorData();

            // An error nested inside scheme is preferred over one directly under extdata.
            XmlNode errorNode = resultDocument.SelectSingleNode("//extdata/scheme/error") ?? 
                                resultDocument.SelectSingleNode("//extdata/error");

            if (errorNode == null)
            {
                return errorData;
            }
            XmlNode errorMessage = errorNode.SelectSingleNode("message");
            XmlNode explanation = errorNode.SelectSingleNode("explanation");

            if (errorMessage != null)
            {
                errorData.ErrorMessage = errorMessage.InnerText;
            }

            if (explanation != null)
            {
                errorData.Explanation = explanation.InnerText;
            }

            TraceError(errorData);

            return errorData;
        }

        private void TraceError(ErrorData errorData)
        {
            // Traces 'message [explanation]' when both are present, otherwise whichever one
            // exists, or a fixed text when neither does.
            if (errorData.ErrorMessage != null && errorData.Explanation != null)
            {
                _trace.Show("{0} [{1}]", errorData.ErrorMessage, errorData.Explanation);
            }
            else if (errorData.ErrorMessage != null)
            {
                _trace.Show(errorData.ErrorMessage);
            }
            else if (errorData.Explanation != null)
            {
                _trace.Show(errorData.Explanation);
            }
            else
            {
                _trace.Show("Unspecified Error");
            }
        }
    }

    /// <summary>
    /// Holds the two texts read from an error element; either stays null when its child element is
    /// missing.
    /// </summary>
    public class ErrorData
    {
        public string ErrorMessage;
        public string Explanation;

        public bool IsEmpty
        {
            get { return string.IsNullOrEmpty(ErrorMessage) && string.IsNullOrEmpty(Explanation); }
        }
    }

    public class ExchangeResult
    {
        public readonly bool IsSuccessResult;
        public readonly XmlDocument ResultDoc;
        public readonly ErrorData ErrorData;
        /// <summary>
        /// Success results get an empty ErrorData, so ErrorData is not null on this path.
        /// </summary>
        public ExchangeResult(bool isSuccessResult, XmlDocument resultDoc)
        {
            IsSuccessResult = isSuccessResult;
            ResultDoc = resultDoc;
            ErrorData = new ErrorData();
        }

        public ExchangeResult(bool isSuccessResult, XmlDocument resultDoc, ErrorData errorData)
        {
            IsSuccessResult = isSuccessResult;
            ResultDoc = resultDoc;
            ErrorData = errorData;
        }

    }
}
