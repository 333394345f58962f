// Stand-in for the repository server's SDK: namespaces the callers import without using a type from them.
namespace Obnevio.RepositoryAccess.Constants
{
    internal static class NamespaceAnchor { }
}

namespace Obnevio.RepositoryAccess.Exceptions
{
    internal static class NamespaceAnchor { }
}

namespace Obnevio.RepositoryAccess.Util
{
    internal static class NamespaceAnchor { }
}

namespace Obnevio.RepositoryAccess.WebControls
{
    internal static class NamespaceAnchor { }
}

namespace Obnevio.RepositoryAccess.Extensions
{
    internal static class NamespaceAnchor { }
}
