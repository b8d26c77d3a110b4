// Stand-in for the PDM client's logging library: a thin wrapper over a log4net logger.
using System;
using log4net.Core;
using Microsoft.VisualBasic;

namespace Jalranix.Logging
{
    public interface IPDMLog
    {
        void Info(string message);
        void Warn(string message);
        void Error(object error);
        bool IsInfoEnabled { get; }
        bool IsDebugEnabled { get; }
        bool IsErrorEnabled { get; }
    }

    public class PDMLogger : IPDMLog, ILoggerWrapper
    {
        private static readonly Type ThisDeclaringType = typeof(PDMLogger);
        private readonly ILogger logger;

        public PDMLogger(ILogger logger)
        {
            this.logger = logger;
        }

        public ILogger Logger { get { return logger; } }

        public bool IsInfoEnabled { get { return logger.IsEnabledFor(Level.Info); } }
        public bool IsDebugEnabled { get { return logger.IsEnabledFor(Level.Debug); } }
        public bool IsErrorEnabled { get { return logger.IsEnabledFor(Level.Error); } }

        public void Info(string message)
        {
            logger.Log(ThisDeclaringType, Level.Info, message, null);
        }

        public void Warn(string message)
        {
            logger.Log(ThisDeclaringType, Level.Warn, message, null);
        }

        // Receives an Exception or Visual Basic's Err object.
        public void Error(object error)
        {
            var ex = error as Exception;
            var err = error as ErrObject;
            if (ex != null)
                logger.Log(ThisDeclaringType, Level.Error, ex.Message, ex);
            else if (err != null)
                logger.Log(ThisDeclaringType, Level.Error, "Error " + err.Number + ": " + err.Description, null);
            else
                logger.Log(ThisDeclaringType, Level.Error, error, null);
        }
    }
}
