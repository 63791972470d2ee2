/*
 * Forwards log entries to the console progress reports in Utils, turning each log level into a
 * typed progress line on standard output.
 */
using System;

using ForeignMigratorCore;
using ForeignMigratorCore.Logger;

namespace PsaMailBackupRestoreCommon
{
	public class ProgressLogger : AbstractLogWriter
	{
		public ProgressLogger(string name)
			: base(name)
		{
			
		}

		protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
		{
			// Debug entries are rejected here; every other level passes this check.
			return level != LogLevel.Debug;
		}

		protected override void physicalWrite(LogLevel level, DateTime date, string message, string details)
		{
			switch (level)
			{
				case LogLevel.Progress:
					Utils.ReportStep(message, details);
					break;
				case LogLevel.Error:
					Utils.ReportLogError(message, details);
					break;
				// Information is printed as a Step line, the same as Progress.
				case LogLevel.Information:
					Utils.ReportStep(message, details);
					break;
				case LogLevel.Warning:
					Utils.ReportWarning(message, details);
					break;
				// Fatal entries write nothing here, and levels not listed also write nothing.
				case LogLevel.Fatal:
					break;
			}
		}
	}
}
