using System;
using System.Collections.Generic;
using System.Drawing;

namespace Evsator.Application.Framework
{
    public interface ICardholderCredentials
    {
        /// <summary>
        /// The type of the smart card.
        /// </summary>
        CardType CardType { get; }

        /// <summary>
        /// A unique identifier of the smart card.
        /// Example: 29982B2BE8744E068A4C8D14940F2CB1.
        /// </summary>
        string CardId { get; }

        /// <summary>
        /// Raw Card Id (calculated by card terminal (PCSC-Transport) at source just after contactless antenna)
        /// for end point servers purpose, like ip-door modules to know the card Id
        /// without contacting PLUS server
        /// </summary>
        string RawCardId { get; set; }

        /// <summary>
        /// In order to allow access:
        ///     1) Status = Active.
        ///     2) ExpirationDate is in future.
        ///     3) Optional: Fingerprint, TWIC CCL, PKI checks are valid.
        /// </summary>
        DateTime ExpirationDate { get; }

        /// <summary>
        /// Some elements may be disabled for SDK to work more efficiently, for example if the cardholder's photograph is
        /// large and not needed for the decision loop. In this case, the photograph will not be available.
        /// </summary>
        Image Photo { get; }

        /// <summary>
        /// The cardholder's name.
        /// </summary>
        string CardholderName { get; }

        /// <summary>
        /// The cardholder's date of birth.
        /// </summary>
        DateTime DateOfBirth { get; }

        /// <summary>
        /// A collection of certificates.
        /// </summary>
        ICollection<ICertificate> Certificates { get; }

        /// <summary>
        /// A collection of fingerprint templates.
        /// </summary>
        ICollection<Byte[]> FingerprintTemplates { get; }

        /// <summary>
        /// A collection of user fields from the PACS.
        /// </summary>
        ICollection<IUserField> UserFields { get; }

        /// <summary>
        /// A collection of access rights
        /// </summary>
        ICollection<IAccessRightAssignment> AccessRights { get; }

        /// <summary>
        /// A collection of custom field name-value pairs from the PACS.
        /// </summary>
        ICollection<ICustomField> CustomFields { get; }

        /// <summary>
        /// Time when this credential should be updated again.
        /// </summary>
        DateTime NextUpdate { get; set; }

        /// <summary>
        /// Can be active, inactive, unconfigured.
        /// </summary>
        Status Status { get; set; }

        /// <summary>
        /// Generic method for retrieving user body fields or certificate elements.
        /// </summary>
        T Get<T>(string name);

        /// <summary>
        /// Generic method for retrieving user body fields or certificate elements.
        /// </summary>
        object Get(string name);

        /// <summary>
        /// Provides a list of element names for discovery purposes.
        /// </summary>
        ICollection<String> GetAllNames();
    }
}
