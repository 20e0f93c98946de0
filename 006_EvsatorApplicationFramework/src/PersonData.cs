/*
 * Mutable record of one person's card data: identifiers, name, birth and expiration dates, two
 * affiliations and photo bytes. The full constructor sets every field at once. The empty one
 * leaves the strings and photo null and both dates at DateTime.MinValue.
 */
using System;
using System.Reflection;

namespace Evsator.Application.Framework {
	[Obfuscation]
	public class PersonData : IPersonData {
		private string affiliation1;
		private string affiliation2;
		private string agencyCardSerialNumber;
		private string cardIdentifier;
		private DateTime dateOfBirth;
		private DateTime expirationDate;
		private string issuerIdentification;
		private string name;
		private byte[] photo;

		public PersonData() { }

		/// <summary>
		/// The parameter order differs from the field order. Both affiliations sit between the
		/// birth and expiration dates, and the two DateTime arguments could be swapped without a
		/// compile error.
		/// </summary>
		public PersonData( string cardIdentifier, string name, DateTime dateOfBirth, string affiliation1, string affiliation2, DateTime expirationDate, string agencyCardSerialNumber, string issuerIdentification, byte[] photo ) {
			this.cardIdentifier = cardIdentifier;
			this.name = name;
			this.dateOfBirth = dateOfBirth;
			this.affiliation1 = affiliation1;
			this.affiliation2 = affiliation2;
			this.expirationDate = expirationDate;
			this.agencyCardSerialNumber = agencyCardSerialNumber;
			this.issuerIdentification = issuerIdentification;
			// The caller's array is stored as is, so later writes to it show through Photo.
			this.photo = photo;
		}

		public string CardIdentifier { get => cardIdentifier; set => cardIdentifier = value; }
		public string Name { get => name; set => name = value; }
		public DateTime DateOfBirth { get => dateOfBirth; set => dateOfBirth = value; }
		public string Affiliation1 { get => affiliation1; set => affiliation1 = value; }
		public string Affiliation2 { get => affiliation2; set => affiliation2 = value; }
		public DateTime ExpirationDate { get => expirationDate; set => expirationDate = value; }
		public string AgencyCardSerialNumber { get => agencyCardSerialNumber; set => agencyCardSerialNumber = value; }
		public string IssuerIdentification { get => issuerIdentification; set => issuerIdentification = value; }
		public byte[] Photo { get => photo; set => photo = value; }
	}
}
