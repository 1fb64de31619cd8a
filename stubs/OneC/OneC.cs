// Stand-in for 1C:Enterprise, the host program that the service drives over COM. It is not
// 1C: it has only the members the service calls, and it writes each call with its arguments
// as one line on standard output, so a run shows what the service asked of 1C.
// CreateObject finds the classes by their ProgId; there is no COM here.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace OneC.Stub
{
    public abstract class Application
    {
        readonly string _progId;

        protected Application(string progId)
        {
            _progId = progId;
        }

        internal void Log(string member, params object[] args)
        {
            Console.WriteLine("{0}.{1}({2})", _progId, member, string.Join(", ", args));
        }
    }

    public abstract class Application8 : Application
    {
        protected Application8(string progId) : base(progId) { }

        /// <summary>Refuses a file infobase whose folder does not exist, as 1C does.</summary>
        public bool Connect(string connectionString)
        {
            Log("Connect", connectionString);
            foreach (string part in connectionString.Split(';'))
            {
                if (part.StartsWith("File=") && !Directory.Exists(part.Substring(5).Trim('"')))
                {
                    throw new COMException("Infobase not found: " + part.Substring(5));
                }
            }
            return true;
        }

        public Processors ExternalDataProcessors { get { return new Processors(this, "ExternalDataProcessors"); } }

        public Processors ExternalProcessings { get { return new Processors(this, "ExternalProcessings"); } }

        public void Terminate()
        {
            Log("Terminate");
        }
    }

    [ProgId("V77.Application")]
    public class V77Application : Application
    {
        public V77Application() : base("V77.Application") { }

        public int rmtrade { get { Log("rmtrade"); return 0; } }

        public int Initialize(object rm, string commandLine, string mode)
        {
            Log("Initialize", rm, commandLine, mode);
            return 1;
        }

        public object EvalExpr(string expression)
        {
            Log("EvalExpr", expression);
            return null;
        }

        public void ExitSystem(int code)
        {
            Log("ExitSystem", code);
        }
    }

    public class Processors
    {
        readonly Application _app;
        readonly string _name;

        internal Processors(Application app, string name)
        {
            _app = app;
            _name = name;
        }

        public Processor Create(string path)
        {
            _app.Log(_name + ".Create", path);
            return new Processor(_app);
        }

        public Processor Create(string path, bool safeMode)
        {
            _app.Log(_name + ".Create", path, safeMode);
            return new Processor(_app);
        }
    }

    public class Processor
    {
        readonly Application _app;

        internal Processor(Application app)
        {
            _app = app;
        }

        public Processor ThisObject { get { return this; } }

        public int Test(string schemes)
        {
            _app.Log("Test", schemes);
            return 1;
        }
    }

    [ProgId("V83.Application")]
    public class V83Application : Application8 { public V83Application() : base("V83.Application") { } }

    [ProgId("V82.Application")]
    public class V82Application : Application8 { public V82Application() : base("V82.Application") { } }

    [ProgId("V81.Application")]
    public class V81Application : Application8 { public V81Application() : base("V81.Application") { } }

    [ProgId("V8.Application")]
    public class V8Application : Application8 { public V8Application() : base("V8.Application") { } }
}
