// Stand-in for the usage-reporting client's Obnevio.UesApplicationClient namespace, which 005's FolderTree.cs imports without using a type from it.
namespace Obnevio.UesApplicationClient
{
    internal static class NamespaceHolder
    {
    }
}
