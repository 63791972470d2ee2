using System;

namespace ForeignMigratorCore.Logger
{
    /// <summary>
    /// Flag values so a log filter can combine several levels into one byte.
    /// </summary>
    [Flags]
    public enum LogLevel : byte
    {
        // Other names of Admin and Info, put first: Mono names a value after its last member.
        /// <summary>The run's progress as its administrator follows it: the Admin entries.</summary>
        Progress = Admin,
        Information = Info,
        Debug = 0x01,
        Info = 0x02,
        Warning = 0x04,
        Error = 0x08,
        Admin = 0x10,
        Fatal = 0x20
    }
}
