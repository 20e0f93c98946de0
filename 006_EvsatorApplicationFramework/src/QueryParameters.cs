/*
 * Dictionary of named query values that prints as "key=value, key=value" and can clone itself.
 * Clones get their own entries but share the value objects.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Evsator.Application.Framework {
	/// <summary>
	/// Glorified dictionary for holding query parameters.
	/// </summary>
	public class QueryParameters : Dictionary<string, object>, ICloneable {
		public QueryParameters() { }

		/// <summary>
		/// A null source yields an empty dictionary, and the copy uses the default key comparer.
		/// </summary>
		public QueryParameters( QueryParameters other ) {
			if ( null == other ) return;
			foreach ( KeyValuePair<string, object> pair in other ) {
				this[pair.Key] = pair.Value;
			}
		}

		public object Clone() => new QueryParameters( this );

		public override string ToString() {
			var sb = new StringBuilder();
			foreach ( KeyValuePair<string, object> pair in this ) {
				if ( sb.Length != 0 ) sb.Append( ", " );
				sb.Append( pair.Key ).Append( "=" ).Append( pair.Value );
			}
			return sb.ToString();
		}
	}
}
