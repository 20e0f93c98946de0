/*
 * Codes for how a fingerprint sample was captured, where -1 means none was given.
 */
namespace Evsator.Application.Framework.IdxBioEngine6
{
    public enum IdxFingerImpression
    {
        BlankImpression = -1,
        LivePlain = 0,
        LiveRolled = 1,
        NonLivePlain = 2,
        NonLiveRolled = 3,
        LatentImpression = 4,
        LatentTracing = 5,
        LatentPhoto = 6,
        LatentLift = 7,
        Swipe = 8,
    }
}
