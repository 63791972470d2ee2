using System;
using System.Runtime.Serialization;

namespace ForeignMigratorCore
{
    /// <summary>
    /// A failure of the migration that the migrator reports to its user.
    /// </summary>
    [Serializable]
    public class MigratorException : Exception
    {
        public MigratorException(string message)
            : base(message)
        {
        }

        public MigratorException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        protected MigratorException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
