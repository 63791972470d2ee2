using System;

namespace ForeignMigratorCore
{
    public static class Msc
    {
        /// <summary>
        /// Logs the exception as an error when writeLog is set, then throws it on when throwFurther
        /// is set.
        /// </summary>
        public static void HandleException(Exception e, bool throwFurther, bool writeLog)
        {
            if (writeLog)
                Logger.Logger.Error(e.Message, e.ToString());

            if (throwFurther)
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e).Throw();
        }
    }
}
