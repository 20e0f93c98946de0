/*
 * Lists the PKI validation models, the overall result codes, and the OCSP response and certificate
 * statuses as plain enums.
 */
namespace Evsator.PivCheck.Blacklists.Plugins
{
    public enum PKIModels
    {
        CpvOnly,
        CpvPlusOcsp,
        OcspOnly,
        ScvpOnly
    }

    public enum PKIResultCodes
    {
        OK = 0,
        Failed = 1,
        Revoked = 2
    }

    /// <summary>
    /// Value 4 is skipped so that each member matches its numeric OCSP responseStatus code.
    /// </summary>
    public enum OcspResponseStatuses
    {
        Successful = 0,
        MalformedRequest = 1,
        InternalError = 2,
        TryLater = 3,
        SigRequired = 5,
        Unauthorized = 6
    }

    public enum OcspReturnCodes
    {
        Unknown = 0,
        Good = 1,
        Revoked = 2,
        Error = 3
    }
}
