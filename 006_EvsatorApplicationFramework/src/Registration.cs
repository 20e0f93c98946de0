/*
 * Property bag keyed by string that holds registration data for later dispatch. Numbers, bools and
 * general objects go through PutString and are stored as text, while images, byte arrays and
 * DateTimes are kept as objects. Get returns the caller's default for an absent key. The copy
 * constructor reads each key through the other registration's Get.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;

namespace Evsator.Application.Framework {
	public class Registration : AbstractRegistration {
		public override int Count => properties.Count;

		public override ICollection<string> Keys => properties.Keys;
		private readonly Dictionary<string, object> properties = new();

		public Registration() { }

		public Registration( IRegistration other ) {
			if ( null == other ) return;
			foreach ( string key in other.Keys ) {
				properties[key] = other.Get( key );
			}
		}

		public override object Get( string key, object defaultValue ) {
			return !properties.ContainsKey( key ) ? defaultValue : properties[key];
		}

		public void Put( string key, object value ) {
			// For example, Put("Card.Number", 1234) stores the string "1234". Put(key, null)
			// stores null, unlike PutString, which stores "".
			switch ( value ) {
				case Image image:
					PutImage( key, image );
					break;
				case byte[] barray:
					PutByteArray( key, barray );
					break;
				case DateTime time:
					PutDateTime( key, time );
					break;
				case null:
					properties[key] = null;
					break;
				default:
					PutString( key, Convert.ToString( value ) );
					break;
			}
		}

		public void PutBool( string key, bool value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutByte( string key, byte value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutByteArray( string key, byte[] value ) {
			// A null array becomes an empty string, so readers can receive a string where they
			// expected bytes; PutImage does the same.
			properties[key] = value ?? ( string.Empty as object );
		}

		public void PutDateTime( string key, DateTime value ) {
			properties[key] = value;
		}

		public void PutDecimal( string key, decimal value ) {
			// Convert.ToString uses the current culture, so 1.5 may be stored as "1,5"; PutDouble
			// and PutFloat behave alike.
			PutString( key, Convert.ToString( value ) );
		}

		public void PutDouble( string key, double value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutFloat( string key, float value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutImage( string key, Image value ) {
			properties[key] = value ?? ( string.Empty as object );
		}

		public void PutInt16( string key, short value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutInt32( string key, int value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutInt64( string key, long value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutSByte( string key, sbyte value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutString( string key, string value ) {
			properties[key] = value ?? string.Empty;
		}

		public void PutUInt16( string key, ushort value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutUInt32( string key, uint value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public void PutUInt64( string key, ulong value ) {
			PutString( key, Convert.ToString( value ) );
		}

		public override string ToString() {
			var sb = new StringBuilder();
			foreach ( var pair in properties ) {
				sb.Append( sb.Length != 0 ? ", " : "" ).Append( pair.Key ).Append( "=" ).Append( pair.Value );
			}
			// The result looks like "Registration { a=1, b=x }", and a derived class shows its own
			// name.
			return new StringBuilder().Append( GetType().Name ).Append( " { " ).Append( sb ).Append( " }" ).ToString();
		}
	}
}
