/*
 * A typed image handle value whose only named member is zero.
 */
namespace Evsator.Application.Framework.IdxMedia
{
    public enum IdxImageHandle
    {
        Zero = 0,
    }
}
