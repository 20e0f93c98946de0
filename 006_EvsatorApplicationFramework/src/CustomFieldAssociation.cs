/*
 * Name/value pair for a custom field that sorts by its name.
 */
using System;

namespace Evsator.Application.Framework
{
	public class CustomFieldAssociation : ICustomField, IComparable<ICustomField>
	{
		private string _name;
		private string _value;

        public CustomFieldAssociation()
        {
        }

		public CustomFieldAssociation(string name, string value)
		{
			this._name = name;
			this._value = value;
		}

		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		public string Value
		{
			get { return _value; }
			set { _value = value; }
		}

		#region IComparable<ICustomField> Members

		public int CompareTo(ICustomField other)
		{
			// Uses culture-sensitive string comparison. A null Name on this instance throws, while
			// a null other.Name sorts before every non-null name.
			int comparison = this.Name.CompareTo(other.Name);
			return comparison;
		}

		#endregion
	}
}
