/*
 * Routes each entry of a registration to events by the dotted path of its key. The first segment,
 * after an optional "Existing" prefix, must be a card or cardholder object name. The next segment
 * picks access-right, custom-field or ID handling, and anything else counts as a plain property.
 * Matching against the configurable name lists ignores case. Each value is logged, redacted when
 * redaction is enabled, before its event fires, and events with no subscriber are skipped.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Evsator.Application.Framework {
	public class RegistrationDispatcher : IRegistrationDispatcher {
		public event OnDomainObjectPropertyCallback OnCardAccessRight;
		public event OnDomainObjectPropertyCallback OnCardCustomField;
		public event OnDomainObjectPropertyValueCallback OnCardID;
		public event OnDomainObjectPropertyCallback OnCardProperty;
		public event OnDomainObjectPropertyCallback OnCardholderAccessRight;
		public event OnDomainObjectPropertyCallback OnCardholderCustomField;
		public event OnDomainObjectPropertyValueCallback OnCardholderID;
		public event OnDomainObjectPropertyCallback OnCardholderProperty;
		public event OnDomainObjectPropertyValueCallback OnExistingCardID;
		public event OnDomainObjectPropertyValueCallback OnExistingCardholderID;

		public ICollection<string> CardAccessRightPropertyNames { get; set; }
		public ICollection<string> CardCustomFieldPropertyNames { get; set; }
		public ICollection<string> CardIDPropertyNames { get; set; }
		public ICollection<string> CardObjectNames { get; set; }
		public ICollection<string> CardholderAccessRightPropertyNames { get; set; }
		public ICollection<string> CardholderCustomFieldPropertyNames { get; set; }
		public ICollection<string> CardholderIDPropertyNames { get; set; }
		public ICollection<string> CardholderObjectNames { get; set; }
		public ICollection<string> ExistingPropertyNames { get; set; }

		/// <summary>
		/// These defaults can be replaced, and a null list matches nothing. Card names are tested
		/// first, so a name that appears in both object lists routes as a card.
		/// </summary>
		public RegistrationDispatcher() {
			CardAccessRightPropertyNames = new List<string>{ "AccessLevel", "AccessRight" };
			CardCustomFieldPropertyNames = new List<string>{ "CustomField", "UserField" };
			CardIDPropertyNames = new List<string>{ "Number" };
			CardObjectNames = new List<string>{ "Badge", "Card", "Credential" };
			CardholderAccessRightPropertyNames = new List<string>{ "AccessLevel", "AccessRight" };
			CardholderCustomFieldPropertyNames = new List<string>{ "CustomField", "UserField" };
			CardholderIDPropertyNames = new List<string>{ "EmployeeID" };
			CardholderObjectNames = new List<string>{ "Cardholder", "Person" };
			ExistingPropertyNames = new List<string>{ "Existing" };
		}

		/// <summary>
		/// Entries are handled in the registration's key order. The first tag that matches neither
		/// object list throws PacsException, and events already raised for earlier tags stand.
		/// </summary>
		public void Dispatch( IRegistration registration ) {
			if ( registration == null ) throw new ArgumentNullException( "registration" );
			foreach ( string tag in registration.Keys ) {
				// For example, "Existing.Card.Number" becomes the queue Existing, Card, Number. A
				// tag of only "Existing" makes the next Dequeue throw InvalidOperationException,
				// and so does the later Peek when only an object name is given.
				var pathComponents = new Queue<string>( tag.Split( new[]{ '.' } ) );
				string component = pathComponents.Dequeue();
				bool existing = false;
				if ( 0 == StrCmp( component, "Existing" ) ) {
					existing = true;
					component = pathComponents.Dequeue();
				}
				object value = registration.Get( tag );
				string valueString = Convert.ToString( value );
				var type = value == null ? null : value.GetType();
				// The type name and string form are taken before any image conversion, so an image
				// logs its own type together with the hex of its JPEG bytes.
				string typeString = type != null ? type.Name : "null";
				// image isn't readable from ToString()
				if ( value is Image image ) {
					// Images are re-encoded as JPEG, and handlers receive these bytes instead of
					// the Image.
					using ( var stream = new MemoryStream() ) {
						image.Save( stream, ImageFormat.Jpeg );
						value = stream.ToArray();
					}
				}
				if ( value is byte[] byteArray ) {
					valueString = ToHexString( byteArray );
				}
				// Redact hashes the text only when redaction is enabled; otherwise the value is
				// logged as is.
				L.Debug( "Registration information: " + tag + " => (" + typeString + ") " + Redactor.Redact( valueString ) );
				// at the root level we should have one of our object names for Badge, Card, Credential, Cardholder, or Person
				if ( NameListContains( CardObjectNames, component ) ) {
					// next we should encounter one of: AccessLevel/AccessRight, CustomField/UserField, Identifier, or AgencyData.*
					component = pathComponents.Peek();
					// AccessRight
					if ( NameListContains( CardAccessRightPropertyNames, component ) ) {
						// we got an access right so dispatch the event but don't pass along the object name
						pathComponents.Dequeue();
						// For example, "Card.AccessLevel.Main" passes "Main". When nothing follows
						// the right name, the handler gets an empty string.
						if ( OnCardAccessRight != null ) OnCardAccessRight( string.Join( ".", pathComponents ), value );
					}
					// CustomField
					else if ( NameListContains( CardCustomFieldPropertyNames, component ) ) {
						pathComponents.Dequeue();
						if ( OnCardCustomField != null ) OnCardCustomField( string.Join( ".", pathComponents ), value );
					}
					// Identifier
					else {
						// only if this is an actual ID value (not a enumerated data type)
						if ( NameListContains( CardIDPropertyNames, component ) ) {
							// The ID name was only peeked, so for "Card.Number" both OnCardID and
							// OnCardProperty fire, the latter with path "Number". An "Existing"
							// tag raises only OnExistingCardID and no property event.
							if ( existing ) {
								if ( null != OnExistingCardID ) OnExistingCardID( value );
							}
							else if ( OnCardID != null ) OnCardID( value );
						}

						// AgencyData or any other card property
						if ( OnCardProperty != null && !existing ) OnCardProperty( string.Join( ".", pathComponents ), value );
					}
				}
				// Cardholder or Person
				else if ( NameListContains( CardholderObjectNames, component ) ) {
					// next we should encounter one of: AccessLevel/AccessRight, CustomField/UserField, Identifier, or AgencyData.*
					component = pathComponents.Peek();
					// AccessRight
					if ( NameListContains( CardholderAccessRightPropertyNames, component ) ) {
						// we got an access right so dispatch the event but pass the 2nd path component
						pathComponents.Dequeue();
						if ( OnCardholderAccessRight != null ) OnCardholderAccessRight( string.Join( ".", pathComponents ), value );
					}
					// CustomField
					else if ( NameListContains( CardholderCustomFieldPropertyNames, component ) ) {
						pathComponents.Dequeue();
						if ( OnCardholderCustomField != null ) OnCardholderCustomField( string.Join( ".", pathComponents ), value );
					}
					// Identifier
					else {
						// The same rule applies as for cards: "Person.EmployeeID" raises
						// OnCardholderID and OnCardholderProperty, while
						// "Existing.Person.EmployeeID" raises only OnExistingCardholderID.
						if ( NameListContains( CardholderIDPropertyNames, component ) ) {
							if ( existing ) {
								if ( null != OnExistingCardholderID ) OnExistingCardholderID( value );
							}
							else if ( OnCardholderID != null ) OnCardholderID( value );
						}
						// AgencyData
						if ( OnCardholderProperty != null && !existing ) OnCardholderProperty( string.Join( ".", pathComponents ), value );
					}
				}
				else {
					// unrecoverable but shouldn't ever happen
					throw new PacsException( "Malformed PACS tag " + tag + " with value " + value );
				}
			}
		}

		/// <summary>
		/// Looks the logger up on every access instead of caching it.
		/// </summary>
		static ILog L => LogManager.GetLogger( typeof( RegistrationDispatcher ) );

		private static int StrCmp( string one, string two ) {
			return string.Compare( one, two, StringComparison.OrdinalIgnoreCase );
		}

		private static bool NameListContains( IEnumerable<string> nameList, string name ) {
			// The match is ordinal and case-insensitive, so "card" matches "Card"; the count scans
			// the whole list.
			return nameList != null && System.Linq.Enumerable.Count( nameList, nameListName => StrCmp( nameListName, name ) == 0 ) != 0;
		}

		private static string ToHexString( byte[] byteArray ) {
			string valueString = "null";
			if ( byteArray != null && byteArray.Length != 0 ) {
				char[] hex = { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F' };
				var sb = new System.Text.StringBuilder();
				foreach ( byte b in byteArray ) {
					// Each byte gives its high nibble, then its low nibble, separated by colons,
					// so {0x0A, 0xFF} gives "0A:FF". A null or empty array gives "null".
					sb.Append( sb.Length != 0 ? ":" : string.Empty ).Append( hex[b >> 4] ).Append( hex[b & 0x0F] );
				}
				valueString = sb.ToString();
			}
			return valueString;
		}
	}
}
