using System;
using System.IO;

namespace Autodesk.Consulting
{
    /// <summary>
    /// The toolkit's log: one line per message, with time and level, appended to
    /// Civil3DToolkit.log in the user's temporary folder. Logging never throws.
    /// </summary>
    public sealed class Log
    {
        private static readonly Lazy<Log> instance = new Lazy<Log>(() => new Log());
        private readonly object gate = new object();

        private Log()
        {
            FilePath = Path.Combine(Path.GetTempPath(), "Civil3DToolkit.log");
        }

        public static Log Instance => instance.Value;

        public string FilePath { get; }

        public void Add(string message) => Write("INFO", message);
        public void Info(string message) => Write("INFO", message);
        public void Debug(string message) => Write("DEBUG", message);
        public void Warning(string message) => Write("WARNING", message);
        public void Error(string message) => Write("ERROR", message);

        public void Exception(Exception exception, string context = null)
        {
            Write("EXCEPTION", (context == null ? "" : context + ": ") + exception);
        }

        private void Write(string level, string message)
        {
            try
            {
                lock (gate)
                    File.AppendAllText(FilePath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {level} {message}{Environment.NewLine}");
            }
            catch
            {
                // A log that cannot be written must not stop the node that logs.
            }
        }
    }
}
