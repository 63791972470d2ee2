/*
 * Chooses which log ExtractLogText returns; Admin gets the implicit value 1.
 */
namespace ForeignMigratorCore
{
    public enum LogCategory
    {
        Trace = 0,
        Admin
    }
}
