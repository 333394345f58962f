// The namespace WebLinkCommon.Provider is named by a using directive of the web controls
// (PageNumberToolbar8.cs) but nothing of it is called; this empty type only makes it exist.
namespace WebLinkCommon.Provider
{
    internal static class NamespaceDoc
    {
    }
}
