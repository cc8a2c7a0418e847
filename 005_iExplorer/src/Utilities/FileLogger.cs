using System;
using System.Diagnostics;
using System.IO;

namespace iExplorer
{
    /// <summary>
    /// Writes the program's trace and console output into a log file (started by App when
    /// logging to a file is on).
    /// </summary>
    public class FileLogger : IDisposable
    {
        private readonly StreamWriter _writer;
        private readonly TextWriterTraceListener _listener;

        public string FilePath { get; }

        public FileLogger(string filePath)
        {
            FilePath = filePath;
            _writer = new StreamWriter(new FileStream(filePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)) { AutoFlush = true };
            _listener = new TextWriterTraceListener(_writer);
            Trace.Listeners.Add(_listener);
            Console.SetOut(TextWriter.Synchronized(_writer));
        }

        public void Dispose()
        {
            Trace.Listeners.Remove(_listener);
            _writer.Dispose();
        }
    }
}
