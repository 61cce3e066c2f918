// Stands in for BitFactory.Logging's FileLogger (the library is served by no package registry):
// appends each entry, with its time and severity, to the file named when it is made.
using System;
using System.IO;

namespace BitFactory.Logging
{
    public class FileLogger : Logger
    {
        private readonly string fileName;
        private readonly object writeLock = new object();

        public FileLogger(string fileName)
        {
            this.fileName = fileName;
        }

        protected override void WriteEntry(string severity, string message)
        {
            string entry = "[" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "] " + severity + ": " + message + Environment.NewLine;
            lock (writeLock)
            {
                try
                {
                    File.AppendAllText(fileName, entry);
                }
                catch (IOException)
                {
                    // A log file that cannot be written (missing folder, file in use) loses the entry
                    // rather than stopping the caller.
                }
                catch (UnauthorizedAccessException)
                {
                }
            }
        }
    }
}
