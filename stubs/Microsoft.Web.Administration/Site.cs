// Stand-in for IIS: a web site with its bindings and applications.
namespace Microsoft.Web.Administration
{
    public sealed class Site
    {
        internal Site(string name, long id)
        {
            Name = name;
            Id = id;
            Bindings = new BindingCollection();
            Applications = new ApplicationCollection();
        }

        public long Id { get; }

        public string Name { get; }

        public BindingCollection Bindings { get; }

        public ApplicationCollection Applications { get; }
    }
}
