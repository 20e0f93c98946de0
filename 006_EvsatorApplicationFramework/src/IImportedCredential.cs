/*
 * Declares the read-only cardholder record handed over by an import: identity, photo, expiry,
 * status, access rights, custom fields, and a privacy key with algorithm and key index bytes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Evsator.Application.Framework {
    public interface IImportedCredential {
        ICollection<IAccessRightAssignment> AccessRightAssignments { get; }
        DateTime CardholderBirthDate { get; }
        string CardholderName { get; }
        Image CardholderPhoto { get; }
        string CardID { get; }
        ICollection<ICustomField> CustomFieldAssignments { get; }
        DateTime Expiration { get; }
        Byte[] PrivacyKey { get; }
        Byte PrivacyKeyAlgorithmID { get; }
        Byte PrivacyKeyKeyIndex { get; }
        Status Status { get; }
    }
}
