/*
 * Exceptions the scout raises for its session and login checks, each a MigratorException with a
 * fixed English message. The public constructors take no arguments, so callers cannot change the
 * text. The protected constructors rebuild an instance from SerializationInfo, which binary
 * serialization needs before a [Serializable] exception can cross a process or remoting boundary.
 */
using System;
using System.Runtime.Serialization;

namespace ForeignMigratorCore
{
    /// <summary>
    /// The scout is in a session opened with another key.
    /// </summary>
    [Serializable]
    public class WinAgentAlreadyUsedException : MigratorException
    {
        public WinAgentAlreadyUsedException()
            : base("The scout is already used by another migration session")
        {
        }

        protected WinAgentAlreadyUsedException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }

    [Serializable]
    public class InvalidUserLoginPasswordException : MigratorException
    {
        /// <summary>
        /// The message does not say which of the two was wrong: a bad login and a bad password give
        /// the same text.
        /// </summary>
        public InvalidUserLoginPasswordException()
            : base("Invalid user login or password")
        {
        }

        protected InvalidUserLoginPasswordException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }

    [Serializable]
    public class UserIsNotAdministratorException : MigratorException
    {
        public UserIsNotAdministratorException()
            : base("The user is not an administrator of the host")
        {
        }

        protected UserIsNotAdministratorException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
