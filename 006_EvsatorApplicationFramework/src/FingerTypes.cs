namespace Evsator.Application.Framework {

    /// <summary>
    /// Finger positions that can be requested from a fingerprint scanner.
    /// </summary>
    public enum FingerTypes {
        LeftIndexFinger = 0,
        LeftLittleFinger = 1,
        LeftMiddleFinger = 2,
        LeftRingFinger = 3,
        LeftThumb = 4,
        RightIndexFinger = 5,
        RightLittleFinger = 6,
        RightMiddleFinger = 7,
        RightRingFinger = 8,
        RightThumb = 9,
        /// <summary>
        /// Any is the last value, after the ten specific fingers numbered 0 to 9.
        /// </summary>
        Any = 10,

        /// <summary>
        /// A finger position that names none of the above.
        /// </summary>
        Unknown = 11,

        // Other spellings of the values above, as callers write them.
        LeftIndex = LeftIndexFinger,
        LeftLittle = LeftLittleFinger,
        LeftMiddle = LeftMiddleFinger,
        LeftRing = LeftRingFinger,
        RightIndex = RightIndexFinger,
        RightLittle = RightLittleFinger,
        RightMiddle = RightMiddleFinger,
        RightRing = RightRingFinger,
        AnyRightThumb = RightThumb,
        AnyFinger = Any
    }
}
