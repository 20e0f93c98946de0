/*
 * Declares read-only identity data for one cardholder: name, affiliations, dates, card serial and
 * issuer identifiers, and photo bytes.
 */
using System;

namespace Evsator.Application.Framework
{
    public interface IPersonData
    {
        String CardIdentifier { get; }
        String Name { get; }
        DateTime DateOfBirth { get; }
        String Affiliation1 { get; }
        String Affiliation2 { get; }
        DateTime ExpirationDate { get; }
        String AgencyCardSerialNumber { get; }
        String IssuerIdentification { get; }
        Byte[] Photo { get; }
    }
}
