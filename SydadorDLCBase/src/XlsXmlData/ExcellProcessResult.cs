/*
 * Holds two strings, Scheme and Path, as a plain value type.
 */
namespace Sydador.DLC.Base.XlsXmlData
{
    public struct ExcellProcessResult
    {
        public string Scheme;
        public string Path;
    }
}
