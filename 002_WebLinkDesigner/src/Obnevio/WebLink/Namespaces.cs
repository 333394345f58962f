// Namespaces the designer's files import and take no type from.
namespace Obnevio.WebLink.ConfigurationController { }
namespace Obnevio.WebLink.AccountService { }
namespace Obnevio.WebLink.DataService { }
namespace WebLinkDesigner.UserPrefs { }
