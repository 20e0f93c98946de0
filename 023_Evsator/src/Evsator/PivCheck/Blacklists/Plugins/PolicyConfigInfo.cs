using System.Reflection;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// One accepted certificate policy (or EKU purpose when ExtendedKeyUsage is set): the agency
    /// codes and credential type it applies to, and the card certificates it covers.
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class PolicyConfigInfo
    {
        public enum CredentialType
        {
            Any,
            PIV,
            PIVI,
            Both
        }

        public string AgencyCodes { get; set; } = "*";
        public string ValidationPolicyOid { get; set; } = "";
        public bool ExtendedKeyUsage { get; set; }
        public bool PivAuthentication { get; set; }
        public bool CardAuthentication { get; set; }
        public bool DigitalSignature { get; set; }
        public bool KeyManagement { get; set; }
        public bool ContentSigning { get; set; }
        public CredentialType Type { get; set; }
    }
}
