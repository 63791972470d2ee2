/*
 * Gives the mail migrator one static entry point for logging. Each method forwards to Logger,
 * after turning a message id into text through Translator, an exception into its Message, or an
 * exception-handling request into Msc.HandleException with chosen defaults.
 */
using System;
using ForeignMigratorCore.Logger;
using ForeignMigratorCore;

namespace MailMsgMigrMng
{	
	public class MailLogger
	{
		public static void Admin(string message)
		{
			Logger.Admin(message);
		}

		public static void Admin(string message, string detail)
		{
			Logger.Admin(message, detail);
		}

		/// <summary>
		/// Looks the id up with Translator.GetString and logs the resulting text at admin level.
		/// </summary>
		public static void AdminString(string messageId)
		{
			Admin(Translator.GetString(messageId));
		}
		
		public static void AdminString(string messageId, object[] o)
		{
			Admin(Translator.Format(messageId, o));
		}

		public static void Debug(string message)
		{
			Logger.Debug(message);
		}

		public static void Debug(string message, string detail)
		{
			Logger.Debug(message, detail);
		}

		public static void Error(string message)
		{
			Logger.Error(message);
		}

		/// <summary>
		/// Only e.Message reaches the log, and the exception type and stack trace are dropped; the
		/// overload that also takes a message does the same.
		/// </summary>
		public static void Error(Exception e)
		{
			Logger.Error(e.Message);
		}

		public static void Error(string message, Exception e)
		{
			Logger.Error(message, e.Message);
		}
		
		public static void Error(string message, string detail)
		{
			Logger.Error(message, detail);
		}

		public static void Warning(string message)
		{
			Logger.Warning(message);
		}

		public static void Warning(string message, string detail)
		{
			Logger.Warning(message, detail);
		}

		public static void Info(string message)
		{
			Logger.Info(message);
		}

		public static void Info(string message, string detail)
		{
			Logger.Info(message, detail);
		}

		public static void RegisterError(Exception e)
		{
			Logger.RegisterError(e);
		}

		public static void IgnoreError(Exception e)
		{
			Logger.IgnoreError(e);
		}

		/// <summary>
		/// Passes throwFurther false and writeLog true, the same pair the migrator code passes
		/// explicitly elsewhere.
		/// </summary>
		public static void HandleException(Exception e)
		{
			HandleException(e, false, true);
		}

		public static void HandleException(Exception e, bool throwFurther, bool writeLog)
		{
			Msc.HandleException(e, throwFurther, writeLog);
		}

	}
}
