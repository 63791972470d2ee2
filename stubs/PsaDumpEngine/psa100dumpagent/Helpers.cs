// Stand-in for the panel's dump engine: psa100dumpagent.Helpers is named by 019's ServerDumpObject's
// using directives and holds nothing its code uses; a namespace is seen from another assembly only
// through a type in it.
namespace psa100dumpagent.Helpers
{
    internal static class NamespaceMarker
    {
    }
}
