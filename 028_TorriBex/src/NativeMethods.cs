/*
 * Holds the Windows IP Helper library's file name as a private constant of this partial class.
 */
using System.Runtime.ConstrainedExecution;
using System.Security;
using System.Security.Permissions;
namespace TorriBex
{
    internal static partial class NativeMethods
    {
        private const string IPHelperApi = "iphlpapi.dll";
    }
}
