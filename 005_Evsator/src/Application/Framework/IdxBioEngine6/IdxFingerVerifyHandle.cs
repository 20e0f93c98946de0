/*
 * A typed handle value whose only named member is zero.
 */
namespace Evsator.Application.Framework.IdxBioEngine6
{
    public enum IdxFingerVerifyHandle
    {
        Zero = 0,
    }
}
