using System;

namespace Evsator.Application.Framework {
	/// <summary>Static utility class for normalizing strings containing personal names.</summary>
	public class NameNormalizer {
		/// <summary>
		/// Reorders the name into GIVENNAME SURNAME format, trims it and upper cases it.
		/// </summary>
		public static string NormalizeName( string fullname ) {
			// "Smith, John" becomes "JOHN SMITH". A null name throws.
			return ReorderName( fullname ).Trim().ToUpper();
		}

		/// <summary>
		/// Splits the name into its components and returns the requested one
		/// (0 = given name, 1 = middle name, 2 = surname).
		/// </summary>
		public static string NameExtractor( string fullname, int component ) {
			// Spaces and dots both split, so "J.R. Smith" gives three parts. A null name throws.
			string[] components = ReorderName( fullname.Trim() ).Split( new[]{ ' ', '.' }, StringSplitOptions.RemoveEmptyEntries );
			if ( components.Length == 2 ) {
				switch ( component ) {
					case 0:
						return components[0];
					case 1:
						// For a two-part name the middle name is a single space, not an empty
						// string.
						return " ";
					case 2:
						return components[1];
				}
			}
			// With four or more parts the last two make the surname; the given and middle names
			// still come from index 0 and 1.
			if ( components.Length > 3 && component == 2 ) {
				// extract the last 2 components as the surname for names with a middle name
				return components[components.Length - 2] + " " + components[components.Length - 1];
			}
			// a name with a single component always yields that component
			if ( components.Length == 0 ) return string.Empty;
			// An index past the end throws, for example component 2 on a name with no middle name
			// does not reach here, but a negative index would throw.
			return components.Length == 1 ? components[0] : components[component];
		}


		/// <summary>
		/// Reorders SURNAME, GIVENNAME format to GIVENNAME SURNAME format
		/// </summary>
		public static string ReorderName( string fullname ) {
			// Only the text before the first comma and the text between the first and second comma
			// are used; anything after a second comma is dropped.
			string[] parts = fullname.Split( new[]{ ',' } );
			// don't modify names that are not in SURNAME, GIVENNAME format
			return parts.Length <= 1 ? parts[0] : ( ( parts[1].Trim() + " " ) + parts[0] );
		}
	}
}
