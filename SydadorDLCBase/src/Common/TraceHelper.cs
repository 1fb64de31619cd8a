using System;
using System.Collections.Generic;
using System.IO;

namespace Sydador.DLC.Base.Common
{
    /// <summary>
    /// Writes trace messages to every writer added. With no writer, only errors are shown, on
    /// standard error: those that stop a run before its writers are set up, or in silent mode.
    /// </summary>
    public class TraceHelper
    {
        private readonly List<TextWriter> _writers = new List<TextWriter>();

        public void AddWriter(TextWriter writer)
        {
            _writers.Add(writer);
        }

        public void Show(MessageLevel level, string format, params object[] args)
        {
            // A message without arguments is shown as it is, braces included.
            string message = args.Length == 0 ? format : string.Format(format, args);
            foreach (TextWriter writer in _writers)
            {
                writer.WriteLine(message);
            }
            if (_writers.Count == 0 && level >= MessageLevel.Error)
            {
                Console.Error.WriteLine(message);
            }
        }

        public void Show(string format, params object[] args)
        {
            Show(MessageLevel.Information, format, args);
        }

        public void Close()
        {
            foreach (TextWriter writer in _writers)
            {
                writer.Close();
            }
            _writers.Clear();
        }
    }
}
