/*
 * Kinds of progress lines; Utils.report prints the member name as the line prefix.
 */
namespace PsaMailBackupRestoreCommon
{
    public enum ProgressTypes
    {
        None,
        TaskStart,
        TaskEnd,
        Step,
        Error,
        Warning,
        LogError
    };    
}
