using System.Security.Cryptography;
using System.Text;

namespace Evsator.Application.Framework {
	/// <summary>
	/// Class that redacts strings into unreadable hashes.
	/// </summary>
	public static class Redactor {
		/// <summary>
		/// When set to true, the redactor will convert strings into unreadable hash representations.
		/// </summary>
		public static bool Enabled {
			// Read from settings on every call, so a change applies to the next call.
			get => Settings.Default.GetBool( "RedactLogData", false );
			set => Settings.Default["RedactLogData"] = value;
		}

		/// <summary>
		/// Redacts the given object if redaction is enabled by first converting the object to a string representation.
		/// If the redactor is not in a redacting state, the object is returned as it was provided.
		/// </summary>
		/// <param name="data">Data to redact.</param>
		/// <returns>An object, usually expected to be an unreadable string.</returns>
		public static object Redact( object data ) {
			// Null stays null, and every other object is treated as its ToString() text.
			if ( data == null ) return null;
			return Redact( data.ToString() );
		}

		/// <summary>
		/// Redacts the given string if redaction is enabled.
		/// If the redactor is not in a redacting state, the string is returned as it was provided.
		/// </summary>
		/// <param name="data">String to redact.</param>
		/// <returns>A string which is always expected to be unreadable and generally not human understandable.</returns>
		public static string Redact( string data ) {
			// Empty and null strings pass through even when redaction is on. The output is 64
			// uppercase hex characters, and because it is unsalted, the same input always gives
			// the same hash, so log lines can still be matched up.
			if ( Enabled && !string.IsNullOrEmpty( data ) ) {
				using ( SHA256 hash = SHA256.Create() ) {
					byte[] hashData = hash.ComputeHash( Encoding.UTF8.GetBytes( data ) );
					var buffer = new StringBuilder();
					foreach ( byte ch in hashData ) {
						buffer.Append( ch.ToString( "X2" ) );
					}
					return buffer.ToString();
				}
			}
			return data;
		}
	}
}
