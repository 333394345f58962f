// The namespaces Web.Storage and Web.Util.TimeSpan are named by using directives of the web
// controls (ResourceUtil.cs; AsyncBase.cs and AnnotationsInfoHandler.cs alias Web.Util.TimeSpan)
// but nothing of them is called; these empty types only make the namespaces exist.
namespace Web.Storage
{
    internal static class NamespaceDoc
    {
    }
}

namespace Web.Util.TimeSpan
{
    internal static class NamespaceDoc
    {
    }
}
