/*
 * Mutable holder that pairs a string key with any object value; nothing is validated, so either
 * may be null.
 */
using System.Reflection;

namespace Evsator.Application.Framework {
	[Obfuscation]
	public class Pair {
		private string key;
		private object value;

		public string Key { get => key; set => key = value; }
		public object Value { get => value; set => this.value = value; }

		public Pair() { }
		public Pair( string key, object value ) {
			this.key = key;
			this.value = value;
		}
	}
}
