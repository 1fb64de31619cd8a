namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Header of a request: the extdata attributes, the scheme and the metadata.
    /// </summary>
    public class ExchangeHeaderDesription
    {
        public string User { get; set; }
        public string Passwd { get; set; }
        public string Server { get; set; }
        /// <summary>Scheme name.</summary>
        public string Name { get; set; }
        public string Request { get; set; }
        public string MetaData { get; set; }
    }
}
