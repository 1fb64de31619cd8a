/*
 * Holds the settings of one exchange as plain properties. The constructor turns on a one-hour
 * timeout, the default proxy and compression, and every other setting starts out null or false.
 */
namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Settings of one exchange, as the command line gives them.
    /// </summary>
    public class ExchangeParams
    {
        public ExchangeParams()
        {
            // 3600 seconds, that is one hour.
            Timeout = 3600;
            UseDefaultProxy = true;
            UseCompression = true;
        }

        public string WebServiceUrl { get; set; }
        public string ProxyUrl { get; set; }
        public string ProxyLogin { get; set; }
        public string ProxyPassword { get; set; }
        /// <summary>False sends the request with no proxy.</summary>
        public bool UseDefaultProxy { get; set; }

        public string UserName { get; set; }
        public string Password { get; set; }
        public string ServerName { get; set; }
        public string DataScheme { get; set; }

        /// <summary>
        /// When no other data source is given, this file supplies the data as well as the header.
        /// </summary>
        public string InputFile { get; set; }
        public string DataFile { get; set; }
        public string ExcelDataFile { get; set; }
        public bool UseStdIn { get; set; }
        public string OutputFile { get; set; }
        public string LogFile { get; set; }

        /// <summary>Request timeout in seconds.</summary>
        public int Timeout { get; set; }
        public bool UseCompression { get; set; }
        public bool UseSoap { get; set; }
        public bool SslDiag { get; set; }
    }
}
