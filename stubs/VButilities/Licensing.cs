// Stand-in for the outside VButilities.Licensing library, with the members 008_CCServer calls.
// It holds no licence key, so it can decrypt no licence text: every licence it is given is
// answered UnableToDecryptLicense. It never answers LicenseStatusOK.
using System;

namespace VButilities.Licensing
{
    public enum StatusCode
    {
        LicenseStatusOK,
        UnableToDecryptLicense,
        UnableToParseLicense,
        NotAuthorizedToRunOnThisMachine
    }

    public class License
    {
        public StatusCode StatusCode { get; internal set; }
        public string GetName() { return ""; }
        public DateTime GetExpirationDate() { return DateTime.MinValue; }
    }

    public class VelocityLicenseManager
    {
        public VelocityLicenseManager(bool checkMachine) { }

        public License GetLicense(string encryptedLicense)
        {
            return new License { StatusCode = StatusCode.UnableToDecryptLicense };
        }
    }
}
