using System;
using ixvarel.Logger;
using Logger = ForeignMigratorCore.Logger.Logger;

namespace CyteVo
{
    /// <summary>
    /// Log writer that forwards messages to the migrator logger
    /// </summary>
    public class MigratorLogWriter : AbstractLogWriter
    {
        /// <summary>
        /// Ctr of the class
        /// </summary>
        /// <param name="name">A log name</param>
        public MigratorLogWriter(string name): base(name)
        {
        }

        /// <summary>
        /// Write a log
        /// </summary>
        /// <param name="level">A log level</param>
        /// <param name="date">A creation date</param>
        /// <param name="message">A log message</param>
        /// <param name="details">A log details</param>
        protected override void physicalWrite(LogLevel level, DateTime date, string message, string details)
        {
            // The levels are not mapped one to one: Trace and any level not listed go to Debug.
            switch(level) {
            case LogLevel.Error:
                Logger.Error(message, details);
                break;

            case LogLevel.Debug:
                Logger.Debug(message, details);
                break;

            case LogLevel.Trace:
                Logger.Debug(message, details);
                break;

            case LogLevel.Info:
                Logger.Info(message, details);
                break;

            case LogLevel.Warning:
                Logger.Warning(message, details);
                break;

            case LogLevel.Admin:
                Logger.Admin(message, details);
                break;

            default:
                Logger.Debug(message, details);
                break;
            }
        }
    }
}
