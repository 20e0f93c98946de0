/*
 * Reads key=value lines from a text file into a case-insensitive map; the indexer returns "" for
 * absent keys.
 */
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace Evsator.Application.Framework {
	public class PropertiesFile : IProperties {
		private readonly Dictionary<string, string> values = new( System.StringComparer.InvariantCultureIgnoreCase );

		public PropertiesFile( string filename ) {
			using ( StreamReader sr = File.OpenText( filename ) ) {
				while ( !sr.EndOfStream ) {
					string line = sr.ReadLine();
					// ignore comment line
					if ( Regex.IsMatch( line, @"^\s*?[;#]" ) ) continue;
					int equalsPos = line.IndexOf( '=' );
					// Each line is split at the first '=' and neither side is trimmed, so "a =
					// b=c" gives key "a " and value " b=c". A repeated key keeps its last value.
					if ( equalsPos >= 0 ) values[line.Substring( 0, equalsPos )] = line.Substring( equalsPos + 1 );
				}
			}
		}

		public IEnumerable<string> Keys => values.Keys;

		public string this[string key] => values.ContainsKey( key ) ? values[key] : "";
	}
}
