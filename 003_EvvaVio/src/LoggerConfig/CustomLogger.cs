/*
 * Wraps a log4net logger so each level method formats its message with string.Format, and only
 * when that level is enabled. A message whose placeholders don't match its arguments is still
 * logged: the arguments are appended comma-joined instead of the call failing.
 */
using System;
using log4net.Core;

namespace EvvaVio.LoggerConfig
{
    /// <summary>
    /// A log4net logger whose messages take composite-format arguments ({0}, {1} …).
    /// </summary>
    public class CustomLogger : LogImpl
    {
        public CustomLogger(ILogger logger) : base(logger)
        {
        }

        public void Trace(string message, params object[] args) => Write(Level.Trace, message, null, args);

        public void Info(string message, params object[] args) => Write(Level.Info, message, null, args);

        public void Warn(string message, params object[] args) => Write(Level.Warn, message, null, args);

        public void Warn(string message, Exception exception, params object[] args) => Write(Level.Warn, message, exception, args);

        public void Error(string message, params object[] args) => Write(Level.Error, message, null, args);

        public void Error(string message, Exception exception, params object[] args) => Write(Level.Error, message, exception, args);

        private void Write(Level level, string message, Exception exception, object[] args)
        {
            // Checking first skips formatting work for disabled levels.
            if (!Logger.IsEnabledFor(level)) return;
            string text;
            try
            {
                // With no arguments the text is used as given, so literal braces need no escaping.
                text = args == null || args.Length == 0 ? message : string.Format(message, args);
            }
            catch (FormatException)
            {
                // Example: "a {1}" with the single argument x is logged as "a {1} x".
                text = message + " " + string.Join(", ", args);
            }

            Logger.Log(typeof(CustomLogger), level, text, exception);
        }
    }
}
