/*
 * Contract that checks a FASC-N string, configured by two URIs and a cache age.
 */
namespace Evsator.PIVCheckAPI {
    public interface ICclManager {
        string URI { get; set; }
        string MD5URI { get; set; }
        int CacheAge { get; set; }

        void Check(string fascn);
    }
}
