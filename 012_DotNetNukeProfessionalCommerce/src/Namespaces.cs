// Namespaces that the store's files import; their types are not part of this store.
namespace DotNetNuke.Professional.Commerce.PaymentControllers { }
namespace DotNetNuke.Professional.Commerce.Checkout { }
namespace DotNetNuke.Professional.Commerce.CatalogProvider { }
namespace DotNetNuke.Professional.Commerce.Cart { }
namespace DotNetNuke.Professional.Commerce.Security { }
namespace DotNetNuke.Professional.Commerce.Utilities.Html { }
