using System;

namespace ForeignMigratorCore.Logger
{
    /// <summary>
    /// Flag values so a log filter can combine several levels into one byte.
    /// </summary>
    [Flags]
    public enum LogLevel : byte
    {
        Debug = 0x01,
        Info = 0x02,
        Warning = 0x04,
        Error = 0x08,
        Admin = 0x10
    }
}
