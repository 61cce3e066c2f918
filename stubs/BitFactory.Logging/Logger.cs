// Stands in for BitFactory.Logging's Logger (the library is served by no package registry):
// only the members the program calls, each writing one entry through the concrete logger.
using System;

namespace BitFactory.Logging
{
    public abstract class Logger
    {
        protected abstract void WriteEntry(string severity, string message);

        public void LogDebug(string message) { WriteEntry("DEBUG", message); }
        public void LogInfo(string message) { WriteEntry("INFO", message); }
        public void LogStatus(string message) { WriteEntry("STATUS", message); }
        public void LogWarning(string message) { WriteEntry("WARNING", message); }
        public void LogError(string message) { WriteEntry("ERROR", message); }
        public void LogCritical(string message) { WriteEntry("CRITICAL", message); }

        public void LogDebug(string message, Exception exception) { WriteEntry("DEBUG", message + Environment.NewLine + exception); }
        public void LogError(string message, Exception exception) { WriteEntry("ERROR", message + Environment.NewLine + exception); }
        public void LogFatal(string message, Exception exception) { WriteEntry("FATAL", message + Environment.NewLine + exception); }
    }
}
