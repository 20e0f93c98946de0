/*
 * Represents one check result as a pair of check OID and integer status, encoded in that order as
 * a DER sequence. It turns the integer into a named status through an enum chosen by the OID.
 */
using System;

using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class ReplyCheck : Asn1Encodable
    {
        /// <summary>
        /// Members take the implicit values 0, 1, 2 and so on, and these are the status codes that
        /// TranslatedStatus casts to. Reordering or inserting members changes how received codes
        /// are read.
        /// </summary>
        public enum BuildPkcPathStatuses
        {
            BuiltAPath,
            CouldNotBuildAPath
        }
        public enum BuildValidPkcPathStatuses
        {
            Valid,
            NotValid
        }
        public enum BuildStatusCheckedPkcPathStatuses
        {
            Valid,
            NotValid,
            RevocationOffline,
            RevocationUnavailable,
            NoKnownSourceForRevocationInformation
        }
        public enum BuildAaPathStatuses
        {
            BuiltAPath,
            CouldNotBuildAPath
        }
        public enum BuildValidAaPathStatuses
        {
            Valid,
            NotValid
        }
        public enum BuildStatusCheckedAaPathStatuses
        {
            Valid,
            NotValid,
            RevocationOffline,
            RevocationUnavailable,
            NoKnownSourceForRevocationInformation
        }
        public enum StatusCheckAcAndBuildStatusCheckedAaPathStatuses
        {
            Valid,
            NotValid,
            RevocationOffline,
            RevocationUnavailable,
            NoKnownSourceForRevocationInformation
        }

        private readonly DerObjectIdentifier _check;
        /// <summary>
        /// With the one-argument constructor the status stays 0. That translates to the first
        /// member of the matching enum, such as BuiltAPath or Valid.
        /// </summary>
        private readonly DerInteger _status = new DerInteger(0);

        public DerObjectIdentifier Check { get { return _check; } }
        public DerInteger Status { get { return _status; } }
        public Enum TranslatedStatus
        {
            get
            {
                // Each case is one of Query's check constants written out. For example, a check
                // ending .3 with status 2 yields
                // BuildStatusCheckedPkcPathStatuses.RevocationOffline. An integer with no named
                // member still casts and produces an unnamed enum value.
                switch (_check.Id)
                {
                    case "1.3.6.1.5.5.7.17.1": return (BuildPkcPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.2": return (BuildValidPkcPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.3": return (BuildStatusCheckedPkcPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.4": return (BuildAaPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.5": return (BuildValidAaPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.6": return (BuildStatusCheckedAaPathStatuses)_status.Value.IntValue;
                    case "1.3.6.1.5.5.7.17.7": return (StatusCheckAcAndBuildStatusCheckedAaPathStatuses)_status.Value.IntValue;
                    // Any other OID throws a plain Exception whose message carries the OID text.
                    default: throw new Exception("Unknown system check OID: " + _check.Id);
                }
            }
        }

        public ReplyCheck(DerObjectIdentifier check)
        {
            _check = check;
        }

        public ReplyCheck(DerObjectIdentifier check, DerInteger status)
        {
            _check = check;
            _status = status;
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_check, _status);
        }
    }
}
