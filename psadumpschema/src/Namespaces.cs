// psadumpschema.Collections and psa_smbschema are named by the dump agents' using directives
// (019's SiteAppDumpObject, 015's PSAClientObject and PSAResellerObject) and hold nothing that
// their code uses; a namespace is seen from another assembly only through a type in it.
namespace psadumpschema.Collections
{
    internal static class NamespaceMarker
    {
    }
}

namespace psa_smbschema
{
    internal static class NamespaceMarker
    {
    }
}
