/*
 * An unsigned return code marked as flags, with named Mask and Zero values.
 */
namespace Evsator.Application.Framework.IdxCommon
{
    [System.Flags]
    public enum IdxReturnCode : uint
    {
        Mask = 3221225472,
        Zero = 0,
    }
}
