// Stand-in for IIS: the lists of sites, bindings and applications.
using System.Collections.ObjectModel;

namespace Microsoft.Web.Administration
{
    public sealed class SiteCollection : Collection<Site>
    {
    }

    public sealed class BindingCollection : Collection<Binding>
    {
    }

    public sealed class ApplicationCollection : Collection<Application>
    {
    }
}
