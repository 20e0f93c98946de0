/*
 * Contract that exposes challenge data and an algorithm ID, and verifies a challenge against its
 * response.
 */
namespace Evsator.PIVCheckAPI {
    public interface IChallengeVerifier {
        byte[] ChallengeData { get; }
        byte AlgorithmID { get; }
        void VerifyChallenge(byte[] challenge,byte[] response);
    }
}
