/*
 * Diagnostic that derives a host, an optional port and an optional proxy from the exchange
 * settings, runs a FullTest probe against them, and returns one string per cipher-suite key found.
 * Any failure yields an empty list instead of an exception.
 */
using System;
using System.Collections.Generic;
using Sydador.DLC.Base.Common;

namespace Sydador.DLC.Base.Engine
{
    public class SslVersionChecker
    {
        private ExchangeParams _pars; 
        private TraceHelper _trace;

        public SslVersionChecker(ExchangeParams pars, TraceHelper trace)
        {
            _pars = pars;
            _trace = trace;
        } 

        public List<string> GetSslVersions()
        {
            try
            {
                return SslVersionsInternal();
            }
            catch (Exception)
            {
                return new List<string>();
            }
        }

        private List<string> SslVersionsInternal()
        {
            List<string> rets = new List<string>();
            FullTest fts = new FullTest();

            const int ReadTimeOut = 20000;
            const int ConnexWait = 0;
            fts.AddECExt = true;
            
            string shost = _pars.WebServiceUrl;

            if (shost.StartsWith("https://"))
            {
                shost = shost.Substring("https://".Length);
                int idx = shost.IndexOf('/');
                if(idx>=0)
                    shost = shost.Substring(0,idx);

                idx = shost.IndexOf('@');
                if(idx>=0)
                    shost = shost.Substring(idx+1);
            }

            Int32 pidx = shost.IndexOf(':');
            // A port is split off only when there is exactly one colon and it is not the last
            // character, so 'host:8443' gives port 8443 and name 'host'.
            if (pidx >= 0 && pidx < shost.Length - 1 && shost.IndexOf(':', pidx + 1) < 0)
            {
                fts.ServerPort = Int32.Parse(shost.Substring(pidx + 1));
                shost = shost.Substring(0, pidx);
            }

            fts.ServerName = shost; 
            fts.ReadTimeout = ReadTimeOut;
            fts.ConnectionWait = ConnexWait;

            if (!String.IsNullOrEmpty(_pars.ProxyUrl))
            {
                // The proxy setting is read as 'name:port'. A non-numeric port throws, and
                // GetSslVersions turns that into an empty list.
                int pindex = _pars.ProxyUrl.IndexOf(':');
                if (pindex > 0)
                {
                    string strport = _pars.ProxyUrl.Substring(pindex + 1).Trim();
                    fts.ProxPort = Int32.Parse(strport);
                    fts.ProxName = _pars.ProxyUrl.Substring(0, pindex).Trim();
                }
            }

            foreach (var keyPair in fts.Run().CipherSuites)
            {
                rets.Add(M.VersionString(keyPair.Key));
            }
            return rets;
        }
    }
}
