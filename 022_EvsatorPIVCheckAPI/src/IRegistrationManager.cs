/*
 * Contract for testing the connection, registering, suspending and validating credentials,
 * checking whether a credential is PIV-I, and listing the user fields that registration defines.
 */
using System;
using System.Collections.Generic;

namespace Evsator.PIVCheckAPI {
    public interface IRegistrationManager {
        void TestConnection();
        void RegisterCredential(CredentialData credential);
        /// <summary>
        /// Suspension needs only the card identifier, unlike registration and validation, which
        /// take the whole CredentialData.
        /// </summary>
        void SuspendCredential(string cardIdentifier);
        void ValidateCredential(CredentialData credential);
        List<IUserField> GetUserFields();
        bool IsPIVI(CredentialData credential);
    }
    /// <summary>
    /// A user field with an ID, description and type; Options holds IUserFieldOption entries, each
    /// an ID and description pair.
    /// </summary>
    public interface IUserField {
        string ID { get; }
        string Description { get; }
        UserFieldType Type { get; }
        List<IUserFieldOption> Options { get; }
    }
    public interface IUserFieldOption {
        string ID { get; }
        string Description { get; }
    }

}
