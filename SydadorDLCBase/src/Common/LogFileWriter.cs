using System.IO;

namespace Sydador.DLC.Base.Common
{
    /// <summary>
    /// Trace writer that appends to a log file.
    /// </summary>
    public class LogFileWriter : StreamWriter
    {
        /// <param name="fileName">Log file, created when missing.</param>
        /// <param name="maxSize">Size limit; -1 sets none, and no other value is used.</param>
        /// <param name="maxFiles">Limit of kept files; -1 sets none, and no other value is used.</param>
        public LogFileWriter(string fileName, int maxSize, int maxFiles)
            : base(fileName, true)
        {
            AutoFlush = true;
        }
    }
}
