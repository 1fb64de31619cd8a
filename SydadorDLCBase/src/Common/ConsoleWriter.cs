using System;
using System.IO;
using System.Text;

namespace Sydador.DLC.Base.Common
{
    /// <summary>
    /// Trace writer for the console. It writes to standard error, since standard output carries
    /// the data.
    /// </summary>
    public class ConsoleWriter : TextWriter
    {
        public override Encoding Encoding
        {
            get { return Console.Error.Encoding; }
        }

        public override void Write(char value)
        {
            Console.Error.Write(value);
        }

        public override void WriteLine(string value)
        {
            Console.Error.WriteLine(value);
        }
    }
}
