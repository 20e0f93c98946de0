using System.Collections.Generic;
using System.Globalization;
using System;
using System.Linq;
using TorriBex.Properties;

namespace TorriBex.Data {
	/// <summary>
	/// Represents a device property type; only the derived members can be instantiated.
	/// </summary>
	public abstract class DevicePropertyType : IDevicePropertyType {
		/// <summary>
		/// Gets the type of the value represented by the property described by this instance.
		/// </summary>
		public Type ValueType { get; private set; }

		private static readonly Dictionary<string, Func<string, DevicePropertyType>> TypeMap;
		public static Dictionary<string, DevicePropertyType> TypeInstances;

		static DevicePropertyType() {
			// WARNING!! The exact names chosen for these are important. They must be identical to the ones
			// in the property type declaration file (CoreAMS.dat).
			Dictionary<string, Func<string, DevicePropertyType>> types = new Dictionary<string, Func<string, DevicePropertyType>>();
			types.Add("list", ListPropertyType.Parse);
			types.Add("integer", IntegerPropertyType.Parse);
			types.Add("real", RealPropertyType.Parse);
			types.Add("datetime", DateTimePropertyType.Parse);
			types.Add("string", StringPropertyType.Parse);
			types.Add("bool", BoolPropertyType.Parse);
			types.Add("email", s => new EmailPropertyType());
			types.Add("host", s => new HostPropertyType());
			types.Add("ipaddress", s => new IPPropertyType());
			types.Add("guid", s => new GuidPropertyType());
			types.Add("file", FilePropertyType.Parse);
			types.Add("accessschedule", AccessScheduleType.Parse);
			types.Add("filepath", FilePathPropertyType.Parse);
			TypeMap = types;
			TypeInstances = new Dictionary<string, DevicePropertyType>();
		}

		/// <summary>
		/// Parses a string into a type instance tracked by <seealso cref="DevicePropertyType.TypeInstances"/>.
		/// </summary>
		/// <param name="typeString">The string to parse and which will be used as a key to lookup in
		/// DevicePropertyType.TypeInstances for an existing instance tracked by the system.</param>
		/// <returns>A type instance that corresponds to the given string.</returns>
		public static DevicePropertyType Parse(string typeString) {
			if(typeString == null)
				throw new ArgumentNullException("typeString");

			if(TypeInstances.ContainsKey(typeString)) // this instance is already tracked and exists in the cache
				return TypeInstances[typeString];

			int parenIndex = typeString.IndexOf('(');
			string entryPoint;
			if(parenIndex >= 0)
				entryPoint = typeString.Substring(0, parenIndex); // delimit this property type at the beginning of the constructor to look up its parse method
			else
				entryPoint = typeString;
			entryPoint = entryPoint.ToLower(CultureInfo.InvariantCulture);
			if(TypeMap.ContainsKey(entryPoint)) {
				DevicePropertyType result = TypeMap[entryPoint](typeString);
				// See if this instance already exists, just with a slightly different text camouflage...
				string thisType = result.ToString();
				if(TypeInstances.ContainsKey(thisType)) {
					// An instance of this type with these settings already exists. Store it in the cache under the keyword used to
					// call this method and return that instance.
					result = TypeInstances[thisType];
					TypeInstances[typeString] = result;
				} else {
					// This is a new instance; start tracking it.
					TypeInstances[typeString] = result;
					// Save this instance but under the base name in case the text form changes when calling ToString() later
					if(!String.Equals(thisType, typeString, StringComparison.OrdinalIgnoreCase))
						TypeInstances[thisType] = result;
				}
				// return the new instance.
				return result;
			} else 
				throw new FormatException();
		}

		/// <summary>
		/// Attempts to convert and decode text into an object value.
		/// </summary>
		/// <param name="value">The text value to be converted.</param>
		/// <returns>The decoded object value created from the <paramref name="value"/></returns>
		/// <exception cref="System.FormatException">The text did not represent a valid object of the compatible type</exception>
		/// <exception cref="System.ArgumentNullException">The <paramref name="value"/> was null</exception>
		public abstract object Convert(string value);

		/// <summary>
		/// Verifies whether the provided text can be converted and decoded into a value.
		/// </summary>
		/// <param name="value">The text value that should be converted.</param>
		/// <returns>true if the text value can be converted; false if it cannot be converted.</returns>
		/// <exception cref="System.ArgumentNullException">The <paramref name="value"/> was null.</exception>
		public abstract bool IsConvertable(string value);

		/// <summary>
		/// Verifies whether the provided value can be encoded to a text value.
		/// </summary>
		/// <param name="original">The value that should be converted to text.</param>
		/// <returns>true if the value can be converted to text; false if it cannot be converted.</returns>
		/// <exception cref="System.ArgumentNullException">The <paramref name="original"/> value was null.</exception>
		public abstract bool IsEncodable(object original);

		/// <summary>
		/// Attempts to encode an object value as text.
		/// </summary>
		/// <param name="original">The original value to be converted.</param>
		/// <returns>The text representation of the <paramref name="original"/> value.</returns>
		/// <exception cref="System.FormatException">The original value was not in a valid format.</exception>
		/// <exception cref="System.ArgumentNullException">The <paramref name="original"/> value was null</exception>
		public abstract string Encode(object original);

		/// <summary>
		/// Initializes an instance of the DevicePropertyType.
		/// </summary>
		/// <param name="valueType">The type of the value contained in this property.</param>
		protected DevicePropertyType(Type valueType) {
			ValueType = valueType;
		}
	}
}
