// Stand-in for the imaging SDK's ObnevioImaging namespace, which 005's DocumentDisplay.cs imports without using a type from it.
namespace ObnevioImaging
{
    internal static class NamespaceHolder
    {
    }
}
