using System;
using System.IO;

namespace ixvarel.Logger
{
  /// <summary>
  /// Event handler for notification against incoming errors.
  /// </summary>
  public delegate void ErrorEventHandler(object userData, ErrorEventArgs args);


  /// <summary>
  /// Severity levels of the XBackup logger.
  /// </summary>
  [Flags]
  public enum LogLevel : byte
  {
    /// <summary>
    /// Writes the most verbose output
    /// </summary>
    Trace = 0x01,

    /// <summary>
    /// Writes debug information useful for Issue analysis.
    /// </summary>
    Debug = 0x02,

    /// <summary>
    /// Writes Informational messages.
    /// </summary>
    Info = 0x04,

    /// <summary>
    /// Warnings about mis-configurations or dangereous situations.
    /// </summary>
    Warning = 0x08,

    /// <summary>
    /// Events that recor an error.
    /// </summary>
    Error = 0x10,

    /// <summary>
    /// Writes only administrative messages like copyright or documentation references.
    /// </summary>
    Admin = 0x20,
  }
}
