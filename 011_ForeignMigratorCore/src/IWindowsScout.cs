/*
 * A scout that can also set up an internal agent for a platform ID.
 */
namespace ForeignMigratorCore
{
    public interface IWindowsScout : IScoutBase
    {
        void InitializeInternalAgent(string platformId);
    }
}
