/*
 * Sends a rendered request to the web service as an HTTP POST and returns the response body as a
 * string. Send can first trace SSL diagnostics. GetHttpRequest then builds the request with
 * process-wide TLS settings and a proxy chosen by GetWebProxy, GetRequest streams the renderer's
 * output into it, and Send reads the reply. Any failure is rethrown wrapped in one exception, and
 * a completion trace is written either way.
 */
using System;
using System.IO;
using System.Net;
using Sydador.DLC.Base.Common;

namespace Sydador.DLC.Base.Engine
{
    internal class WebServicePostInvoker : IWebServiceInvoker
    {
        private readonly ExchangeParams _pars;
        private readonly TraceHelper _trace;
        /// <summary>
        /// Request timeout in milliseconds: a Timeout setting of 30 becomes 30000.
        /// </summary>
        private readonly int XDataLinkTimeout;
        private readonly IRequestRenderer _requestRenderer;

        public WebServicePostInvoker(ExchangeParams pars, TraceHelper trace, IRequestRenderer requestRenderer)
        {
            _pars = pars;
            _trace = trace;
            _requestRenderer = requestRenderer;
            XDataLinkTimeout = _pars.Timeout * 1000;
        }

        public string Send(Stream inputStream)
        {
            try
            {
                // The SSL probe does not throw, so a failing check only shows an empty list in the
                // trace.
                if (_pars.SslDiag)
                {
                    SslVersionChecker checker = new SslVersionChecker(_pars, _trace);
                    var vers = checker.GetSslVersions();
                    _trace.Show("Available SSL versions: {0}", String.Join(", ", vers.ToArray()));
                }

                _trace.Show("Post invoker.");

                // GetResponse is called only after GetRequest has finished writing and closed the
                // request stream, which completes the upload.
                using (WebResponse response = GetRequest(inputStream).GetResponse())
                {
                    _trace.Show("Uploading complete. Waiting for response.");
                    if (response == null)
                    {
                        throw new ApplicationException("Missing response");
                    }

                    using (Stream dataStream = response.GetResponseStream())
                    {
                        if (dataStream == null)
                        {
                            throw new ApplicationException("Missing response");
                        }

                        using (StreamReader reader = new StreamReader(dataStream))
                        {
                            return reader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Every exception, including the missing-response ones above, is rewrapped here
                // with the original kept as the inner exception.
                throw new Exception("Web service exception: " + exc.Message, exc);
            }
            finally
            {
                _trace.Show("Request to Web service completed");
            }
        }

        private WebRequest GetRequest(Stream inputStream)
        {
            var webRequest = GetHttpRequest(); 
            using (Stream stream = webRequest.GetRequestStream())
            {
                using (Stream encodingStream = new EncodingStream(stream, _trace))
                {
                    // Passing true adds the 'XMLData=' prefix, which matches the form-urlencoded
                    // content type set on the request.
                    _requestRenderer.Render(inputStream, encodingStream, true);
                }
            }
            return webRequest;
        }
       
        private IWebProxy GetWebProxy()
        {
            // An explicit proxy address wins over UseDefaultProxy. A login without a password is
            // sent with an empty password.
            if (_pars.ProxyUrl != null)
            {
                //Если прокси-сервер указан явно в настройках
                IWebProxy proxy = new WebProxy(_pars.ProxyUrl);

                if (!string.IsNullOrEmpty(_pars.ProxyLogin))
                {
                    string pwd = _pars.ProxyPassword ?? string.Empty;
                    proxy.Credentials = new NetworkCredential(_pars.ProxyLogin, pwd);
                }
                _trace.Show("Using proxy: {0}", ((WebProxy)proxy).Address);
                return proxy;
            }
            if (_pars.UseDefaultProxy)
            {
                //Если прокси-сервер берем по умалчанию
                _trace.Show("Using default proxy");
                // The system default proxy is given the current user's default credentials.
                IWebProxy proxy = WebRequest.DefaultWebProxy;
                proxy.Credentials = CredentialCache.DefaultCredentials;
                return proxy;
            }
            //Если явный прямой доступ в Интернет
            _trace.Show("Using direct connection");
            // An empty proxy sends the request directly; null would leave the system proxy on.
            return new WebProxy();
        }

        private WebRequest GetHttpRequest()
        {
            _trace.Show("Begin uploading data to server");

            // These ServicePointManager settings are process-wide, so they also apply to every
            // later request the process makes. Turning off Expect100Continue sends the body
            // without waiting for a 100-Continue reply.
            ServicePointManager.CertificatePolicy = new CertPolicy();
            ServicePointManager.Expect100Continue = false;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.SystemDefault
                | SecurityProtocolType.Tls
                ;


            HttpWebRequest httpWebRequest = (HttpWebRequest) WebRequest.Create(_pars.WebServiceUrl + "/Request");

            httpWebRequest.Method = "POST";
            httpWebRequest.Timeout = XDataLinkTimeout;

            IWebProxy proxy = GetWebProxy();
            if (proxy != null)
            {
                httpWebRequest.Proxy = proxy;
            }

            httpWebRequest.ContentType = "application/x-www-form-urlencoded";
            if (_pars.UseCompression)
            {
               // With compression on, the wrapping HttpWebRequestCompressed is returned in place
               // of the configured request, and GetRequest then writes the body through it.
               return new HttpWebRequestCompressed(httpWebRequest);            
            }

            return httpWebRequest;
        }

    

        private void ApplyProtIfWork(SecurityProtocolType protocolType)
        {
            _trace.Show("Check download with protocol type: {0}",protocolType);


            var savedProtocol = ServicePointManager.SecurityProtocol;
            try
            {
                ServicePointManager.SecurityProtocol = protocolType;
                WebRequest httpWebRequest = WebRequest.Create(_pars.WebServiceUrl);
                httpWebRequest.Method = "GET";
                httpWebRequest.Timeout = XDataLinkTimeout;

                IWebProxy proxy = GetWebProxy();
                if (proxy != null)
                {
                    httpWebRequest.Proxy = proxy;
                }

                WebResponse resp = httpWebRequest.GetResponse();
                if (((HttpWebResponse) resp).StatusCode != HttpStatusCode.OK)
                    throw new Exception(String.Format("Invalid status code: {0}", ((HttpWebResponse)resp).StatusCode));


                _trace.Show("Check ok");
            }
            catch (Exception e)
            {
                _trace.Show("Check failed: {0}", e.Message);
                ServicePointManager.SecurityProtocol = savedProtocol;
            }
        }
    }
}
