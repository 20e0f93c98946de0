// Stand-in for the Unikey dongle API: the device can't be had here, so the search finds no dongle.
namespace Unikey.Net.Apis
{
    public static class UnikeyAppApis
    {
        /// <summary>
        /// Error code returned when no dongle is attached.
        /// </summary>
        public const long ErrorNoDongle = 200;

        /// <summary>
        /// Finds the attached dongles; returns 0 and their handles and IDs when any is found.
        /// </summary>
        public static long UniKey_Find(out long[] handles, out long[] ids, ref long bufferLen)
        {
            handles = new long[0];
            ids = new long[0];
            bufferLen = 0;
            return ErrorNoDongle;
        }
    }
}
