/*
 * Rewrites card numbers with a configurable regular-expression search and replacement; Clone and
 * the copy constructor carry both strings over.
 */
using System;
using System.Text.RegularExpressions;

namespace Evsator.Application.Framework {
	public class ManipulateCardNumberOptions : ICloneable, IManipulateCardNumberOptions {
		public object Clone() => new ManipulateCardNumberOptions( this );

		public string Replacement { get => replace; set => replace = value; }

		private string replace = string.Empty;

		public string SearchPattern { get => search; set => search = value; }

		private string search = string.Empty;

		public ManipulateCardNumberOptions() {
		}

		public ManipulateCardNumberOptions( IManipulateCardNumberOptions numberOptions ) {
			if ( numberOptions == null ) return;
			search = numberOptions.SearchPattern;
			replace = numberOptions.Replacement;
		}

		public ManipulateCardNumberOptions( string searchPattern, string replacement ) {
			search = searchPattern;
			replace = replacement;
		}

		public string Process( string cardNum ) {
			try {
				// An invalid pattern or a null input makes Regex.Replace throw, and the result is
				// then an empty string. For example, pattern "^0+" with replacement "" turns
				// "00123" into "123".
				return Regex.Replace( cardNum, search, replace );
			}
			catch ( Exception ) {
				return string.Empty;
			}
		}
	}
}
