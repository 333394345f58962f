// Stand-in for IIS: an application of a site ("/" for the root).
namespace Microsoft.Web.Administration
{
    public sealed class Application
    {
        internal Application(string path)
        {
            Path = path;
        }

        public string Path { get; }
    }
}
