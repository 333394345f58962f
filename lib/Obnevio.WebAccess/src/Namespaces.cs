// Namespaces named by using directives of the web controls (ZipEntriesHandler.cs,
// Tiling/TileRequestHandler.cs) of which nothing is called; these empty types only make them exist.
namespace Obnevio.WebAccess.MSAzureStorage
{
    internal static class NamespaceDoc
    {
    }
}

namespace Obnevio.WebAccess.HtmlToRtf
{
    internal static class NamespaceDoc
    {
    }
}

namespace Obnevio.WebAccess.TimeZoneConverter
{
    internal static class NamespaceDoc
    {
    }
}
