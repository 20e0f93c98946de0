/*
 * Holds one credential's data for import: cardholder details, card ID, expiration, status, a
 * privacy key with its algorithm and index bytes, and lists of access-right and custom-field
 * assignments. The copy constructor fills a new instance from any IImportedCredential. It shares
 * the list entries and the photo with the source, but gives the key bytes their own array.
 * ToString renders every property on one line. The string properties never return null, because
 * both their getters and setters turn null into an empty string.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;

namespace Evsator.Application.Framework {
	public class ImportedCredential : IImportedCredential {
		/// <summary>
		/// This list is exposed directly through AccessRightAssignments, so callers add and remove
		/// entries on it, but they can't replace the collection itself.
		/// </summary>
		private readonly List<IAccessRightAssignment> accessRightAssignments = new();
		private DateTime cardholderBirthDate;
		private string cardholderName = string.Empty;
		private Image cardholderPhoto;
		private string cardID = string.Empty;
		private readonly List<ICustomField> customFieldAssignments = new();
		private DateTime expiration;
		private byte[] privacyKey;
		private byte privacyKeyAlgorithmID;
		private byte privacyKeyKeyIndex;
		private Status status;

		public ImportedCredential() {
		}

		public ImportedCredential( IImportedCredential credential ) {
			// A null source leaves every field at its default: empty lists and strings, a null
			// photo and key, zero bytes and DateTime.MinValue dates.
			if ( credential == null ) return;
			// Entries are added as the same object references, so an assignment later changed
			// through the source also changes here.
			foreach ( IAccessRightAssignment ara in credential.AccessRightAssignments ) {
				AccessRightAssignments.Add( ara );
			}
			foreach ( ICustomField cf in credential.CustomFieldAssignments ) {
				CustomFieldAssignments.Add( cf );
			}
			// The privacy key is copied into its own array, with its algorithm and index.
			PrivacyKey = (byte[])credential.PrivacyKey?.Clone();
			PrivacyKeyAlgorithmID = credential.PrivacyKeyAlgorithmID;
			PrivacyKeyKeyIndex = credential.PrivacyKeyKeyIndex;
			CardholderBirthDate = credential.CardholderBirthDate;
			CardholderName = credential.CardholderName;
			// The Image is shared, not duplicated, so disposing it through either credential
			// affects both.
			CardholderPhoto = credential.CardholderPhoto;
			CardID = credential.CardID;
			Expiration = credential.Expiration;
			Status = credential.Status;
		}

		public ICollection<IAccessRightAssignment> AccessRightAssignments => accessRightAssignments;

		public DateTime CardholderBirthDate {
			get => cardholderBirthDate;
			set => cardholderBirthDate = value;
		}

		public string CardholderName {
			get => cardholderName ?? string.Empty;
			set => cardholderName = value ?? string.Empty;
		}

		public Image CardholderPhoto {
			get => cardholderPhoto;
			set => cardholderPhoto = value;
		}

		public string CardID {
			get => cardID ?? string.Empty;
			set => cardID = value ?? string.Empty;
		}

		public ICollection<ICustomField> CustomFieldAssignments => customFieldAssignments;

		public DateTime Expiration {
			get => expiration;
			set => expiration = value;
		}

		public byte[] PrivacyKey {
			get => privacyKey;
			set => privacyKey = value;
		}

		public byte PrivacyKeyAlgorithmID {
			get => privacyKeyAlgorithmID;
			set => privacyKeyAlgorithmID = value;
		}

		public byte PrivacyKeyKeyIndex {
			get => privacyKeyKeyIndex;
			set => privacyKeyKeyIndex = value;
		}

		public Status Status {
			get => status;
			set => status = value;
		}

		public override string ToString() {
			StringBuilder sbAccessRightAssignments = new();
			foreach ( IAccessRightAssignment ara in AccessRightAssignments ) {
				// The separator is added only once the builder already holds text, which gives "a,
				// b, c" with no leading comma.
				sbAccessRightAssignments.Append( sbAccessRightAssignments.Length != 0 ? ", " : "" ).Append( ara );
			}

			StringBuilder sbCustomFieldAssignments = new();
			foreach ( ICustomField cf in CustomFieldAssignments ) {
				sbCustomFieldAssignments.Append( sbCustomFieldAssignments.Length != 0 ? ", " : "" ).Append( cf );
			}

			// A null key prints as an empty string; otherwise the raw key bytes appear in Base64
			// in the result.
			string privacyKey = PrivacyKey != null ? Convert.ToBase64String( PrivacyKey ) : string.Empty;
			// Radix 16 is used without padding, so an algorithm ID of 10 prints as "a" and 255 as
			// "ff".
			string privacyKeyAlgID = Convert.ToString( PrivacyKeyAlgorithmID, 16 );
			string privacyKeyKeyIndex = Convert.ToString( PrivacyKeyKeyIndex, 16 );
			return new StringBuilder().Append( GetType().Name ).Append( " { " )
				.Append( "AccessRightAssignments=" ).Append( sbAccessRightAssignments ).Append( ", " )
				.Append( "CardholderBirthDate=" ).Append( CardholderBirthDate ).Append( ", " )
				.Append( "CardholderName=" ).Append( CardholderName ).Append( ", " )
				.Append( "CardholderPhoto=" ).Append( CardholderPhoto ).Append( ", " )
				.Append( "CardID=" ).Append( CardID ).Append( ", " )
				.Append( "CustomFieldAssignments=" ).Append( sbCustomFieldAssignments ).Append( ", " )
				.Append( "Expiration=" ).Append( Expiration ).Append( ", " )
				.Append( "PrivacyKey=" ).Append( privacyKey ).Append( ", " )
				.Append( "PrivacyKeyAlgorithID=" ).Append( privacyKeyAlgID ).Append( ", " )
				.Append( "PrivacyKeyKeyIndex=" ).Append( privacyKeyKeyIndex ).Append( ", " )
				.Append( "Status=" ).Append( Status ).Append( " }" ).ToString();
		}
	}
}
