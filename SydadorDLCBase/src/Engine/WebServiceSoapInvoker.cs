/*
 * Sends the rendered request through a generated SOAP client instead of a raw POST. The
 * constructor picks the compressing or the plain xDataLinkClient and sets its URL, timeout, proxy
 * and credentials once. Send then renders the request into memory and passes it as a string to the
 * client's Request call, returning that call's result.
 */
using System.IO;
using System.Net;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.DataExchange;

namespace Sydador.DLC.Base.Engine
{
    internal class WebServiceSoapInvoker : IWebServiceInvoker
    {
        private readonly ExchangeParams _pars;
        private readonly TraceHelper _trace;
        private readonly IRequestRenderer _requestRenderer;
        private readonly xDataLinkClient _soapProxy;

        public WebServiceSoapInvoker(ExchangeParams pars, TraceHelper trace, IRequestRenderer requestRenderer)
        {
            _pars = pars;
            _trace = trace;
            _requestRenderer = requestRenderer;

            // UseCompression is read only here, so the client type is fixed for the lifetime of
            // this instance.
            _soapProxy = _pars.UseCompression ? new xDataLinkClientCompress(_pars.WebServiceUrl) : new xDataLinkClient(_pars.WebServiceUrl);
            ConfigureSoapProxy();
        }

        public string Send(Stream inputStream)
        {
            _trace.Show("Soap invoker. Begin uploading data to server.");

            using (MemoryStream buffer = new MemoryStream())
            {
                // No 'XMLData=' prefix is written, because the SOAP client carries the request as
                // a string argument. The buffer is rewound because rendering leaves it positioned
                // at the end.
                _requestRenderer.Render(inputStream, buffer, false);
                buffer.Position = 0;
                string request = new StreamReader(buffer).ReadToEnd();
                return _soapProxy.Request(request);
            }
        }

        private void ConfigureSoapProxy()
        {
            _soapProxy.Url = _pars.WebServiceUrl;
            // The settings timeout is in seconds, and the client expects milliseconds.
            _soapProxy.Timeout = _pars.Timeout * 1000;

            IWebProxy proxy = GetWebProxy();
            if (proxy != null)
            {
                _soapProxy.Proxy = proxy;
            }

            // Sends the current user's default credentials with the first request instead of
            // waiting for an authentication challenge.
            _soapProxy.PreAuthenticate = true;
            _soapProxy.Credentials = CredentialCache.DefaultCredentials;
        }

        private IWebProxy GetWebProxy()
        {
            // Same selection as in the POST invoker: an explicit proxy first, then the system
            // default, otherwise a direct connection.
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
                IWebProxy proxy = WebRequest.DefaultWebProxy;
                proxy.Credentials = CredentialCache.DefaultCredentials;
                return proxy;
            }
            //Если явный прямой доступ в Интернет
            _trace.Show("Using direct connection");
            // An empty proxy sends the request directly; null would leave the system proxy on.
            return new WebProxy();
        }
    }
}
