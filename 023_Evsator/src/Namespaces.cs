// Named in using lines of the plug-in's files only.
namespace Evsator.Applications.Verification.Plugins.Configuration { }
namespace Evsator.Application.Framework.Controls { }
