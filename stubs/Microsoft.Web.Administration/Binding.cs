// Stand-in for IIS: a site binding ("address:port:host").
namespace Microsoft.Web.Administration
{
    /// <summary>
    /// This stub keeps only Protocol and BindingInformation, unlike IIS's Binding, which also
    /// exposes Host and EndPoint parsed from it.
    /// </summary>
    public sealed class Binding
    {
        internal Binding(string protocol, string bindingInformation)
        {
            Protocol = protocol;
            BindingInformation = bindingInformation ?? "";
        }

        public string Protocol { get; }

        public string BindingInformation { get; }
    }
}
