/*
 * Contract for fingerprint work: setting a license, capturing to a file from a device with
 * optional UI, cancelling a capture, reading finger types from a template, and matching a file
 * against a template.
 */
using Evsator;

namespace Evsator.PIVCheckAPI {
    public interface IBiometricsManager {
        string ComputerID { get; }
        void SetLicense(string customerID,string license);
        void CaptureFingerprint(string fingerprintFile,CaptureDevice device,bool displayUI,FingerType[] fingerTypes);
        void CancelCapture();
        FingerType[] GetFingerTypes(byte[] fingerprint);
        int MatchFingerprint(string fingerprintFile,byte[] template);
    }
}
