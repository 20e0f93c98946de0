using System;
using System.Collections.Generic;
using Evsator.Application.Framework.Config;
using Evsator.Application.Framework.Pacs;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// A plugin to communicate with a Physical-Access-Control-System (PACS).
    /// </summary>
    public interface IPACSPlugin : IConfigurable, IDisposable
    {
        /// <summary>
        /// A collection of capabilities for this PACS.
        /// </summary>
        ICollection<PacsCapability> Capabilities { get; }

        /// <summary>
        /// A short friendly name for this plugin for Licensing purposes.
        /// </summary>
        String DisplayName { get; }

        /// <summary>
        /// Unique name for this plugin for Licensing purposes.
        /// </summary>
        string InternalName { get; }

        /// <summary>
        /// Activate a credential with a specific ID.
        /// </summary>
        void ActivateCredential(string id);

        /// <summary>
        /// Add an access right to a specific credential.
        /// </summary>
        void AddAccessRight(string id, IRegistration accessRight);

        /// <summary>
        /// Deactivate a credential with a specific ID.
        /// </summary>
        void DeactivateCredential(string id);

        /// <summary>
        /// Delete a credential with a specific ID.
        /// </summary>
        void DeleteCredential(string id);

        /// <summary>
        /// Get the card status from the PACS of a specific card ID.
        /// </summary>
        PacsCardStatuses GetCardStatus(string id);

        /// <summary>
        /// Import access rights from the PACS.
        /// </summary>
        void ImportAccessRights(ImportAccessRightCB importAccessRight);

        /// <summary>
        /// Import credentials from the PACS.
        /// </summary>
        void ImportCardholderCredentials(ImportCredentialCB importCredential, DateTime lastImport);

        /// <summary>
        /// Send registration information to the PACS.
        /// </summary>
        void Register(IRegistration registration);

        /// <summary>
        /// Remove an access right from a specific credential.
        /// </summary>
        void RemoveAccessRight(string id, IRegistration accessRight);

        /// <summary>
        /// Send an event to the PACS.
        /// </summary>
        void SendEvent(ISendEventContext context);
    }
}
