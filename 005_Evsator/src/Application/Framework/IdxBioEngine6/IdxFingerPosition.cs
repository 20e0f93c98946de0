/*
 * Codes for which finger a sample came from: 1 to 5 are right-hand fingers, 6 to 10 left, 0
 * unknown and -1 none.
 */
namespace Evsator.Application.Framework.IdxBioEngine6
{
    public enum IdxFingerPosition
    {
        BlankPosition = -1,
        Unknown = 0,
        RightThumb = 1,
        RightIndexFinger = 2,
        RightMiddleFinger = 3,
        RightRingFinger = 4,
        RightLittleFinger = 5,
        LeftThumb = 6,
        LeftIndexFinger = 7,
        LeftMiddleFinger = 8,
        LeftRingFinger = 9,
        LeftLittleFinger = 10,
    }
}
