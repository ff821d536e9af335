// Namespaces that files of this part import but that hold none of the types they use (the
// missing library these names come from is not needed): declared here so the imports resolve.
namespace Cyreren.Library.Utilities { }
namespace Cyreren.Library.Utilities.Crypto { }
namespace Cyreren.Library.Model { }
namespace Cyreren.Library.Helpers { }
namespace Cyreren.Core.Repository.Integrador { }
namespace Cyreren.Core.Integrador { }
namespace Cyreren.Integrador.Controller { }
