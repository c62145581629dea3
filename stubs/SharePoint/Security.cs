// Stand-in for SharePoint's Microsoft.SharePoint.Security: the web parts import the namespace and call
// nothing in it.
namespace Microsoft.SharePoint.Security
{
    internal static class NamespaceMarker
    {
    }
}
