using System;
using ForeignMigratorCore.Logger;
using ixvarel.Logger;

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
            // The levels are not mapped one to one: INFO and any level not listed go to Debug, and
            // NORMAL is the level that goes to Info.
            switch(level) {
            case LogLevel.ERROR:
                Logger.Error(message, details);
                break;

            case LogLevel.DEBUG:
                Logger.Debug(message, details);
                break;

            case LogLevel.INFO:
                Logger.Debug(message, details);
                break;

            case LogLevel.NORMAL:
                Logger.Info(message, details);
                break;

            case LogLevel.WARNING:
                Logger.Warning(message, details);
                break;

            case LogLevel.ADMIN:
                Logger.Admin(message, details);
                break;

            default:
                Logger.Debug(message, details);
                break;
            }
        }
    }
}
