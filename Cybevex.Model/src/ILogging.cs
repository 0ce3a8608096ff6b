/*
 * Declares a logging contract for error, exception, fatal and info entries, each tagged with the
 * Type of the code doing the logging.
 */
using System;

namespace Cybevex.Model
{
    public interface ILogging
    {
        void Error(Type loggerType, string message);
        void ErrorException(Type loggerType, string message, Exception ex);
        void FatalException(Type loggerType, string message, Exception ex);
        void Info(Type loggerType, string message);
    }
}
