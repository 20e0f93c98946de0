/*
 * Names the licensable options, numbered implicitly from 0 (CertManager) to 20 (UsePivModulo),
 * with alternate names that reuse an existing option's number.
 */
using System;

namespace Evsator.Application.Framework
{
    [Serializable]
    public enum LicenseOptions
    {
        /// <summary>
        /// Values follow declaration order, so inserting or reordering a member renumbers every
        /// later option, the aliases that point at them and any stored number.
        /// </summary>
        CertManager,
        CogentFingerprintPlugin,
        DatastripFingerprintPlugin,
        IdentixFingerprintPlugin,
        Workstation,
        Registration,
        AuditTrail,
        Mobile,
        MobileValidation,
        MobileRegistration,
        ReaderServices,
        DoorControl,
        FIPS201SDK,
        FIPS140,
        DataImport,
        IDPublisher,
        PIVCheck,
        OMNICheck,
        PIVCheckPlus,
        OMNICheckPlus,
        UsePivModulo,

        // Other spellings of the options above; they share their option's licence bit.
        CredentialManager = CertManager,
        WorkstationRegistration = Registration,
        WorkstationAudit = AuditTrail,
        ReaderServicesSdk = ReaderServices,
        FeatureFips140 = FIPS140,
        IdPublisher = IDPublisher,
        IdPublish = IDPublisher,
        PivCheck = PIVCheck
    }
}
