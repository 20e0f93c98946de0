using System;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing password. 
    /// </summary>
    public class PasswordPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="min">min password length</param>
        /// <param name="max">max password length</param>
        /// <param name="maskChar">the masking character for the password</param>
        public PasswordPropertyType(int min, int max, char maskChar)
            : base(typeof(string))
        {
            MinLength = min;
            MaxLength = max;
            MaskChar = maskChar;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public PasswordPropertyType()
            : this(MinLengthValue, MaxLengthValue, MaskCharValue)
        {
        }

        /// <summary>
        /// Minimum password default value
        /// </summary>
        public static int MinLengthValue
        {
            get { return 0; }
        }

        /// <summary>
        /// Maximum password default value
        /// </summary>
        public static int MaxLengthValue
        {
            get { return 4000; }
        }

        /// <summary>
        /// Default Mask Char value
        /// </summary>
        public static char MaskCharValue
        {
            get { return '*'; }
        }

        /// <summary>
        /// Min password length, inclusive
        /// </summary>
        public int MinLength { get; protected set; }
        /// <summary>
        /// Max password length, inclusive
        /// </summary>
        public int MaxLength { get; protected set; }

        /// <summary>
        /// Mask character for this password property type
        /// </summary>
        public char MaskChar {get;protected set;}

        /// <summary>
        /// Parse the input string and return a Device Property Type instance of type Password.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "Password(minLen,MaxLen,MaskChar)"</param>
        /// <returns>an instance of Password Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static PasswordPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            if (typeString.StartsWith("Password(", StringComparison.InvariantCultureIgnoreCase))
            {
                // Default limits (0, 4000, '*') stay in place for any part the type string leaves
                // out.
                PasswordPropertyType pType = new PasswordPropertyType();

                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                if (end < 0)
                    throw new FormatException();

                string content = typeString.Substring(start + 1, end - start - 1);
                string[] toks = content.Split(',');

                // Exactly two tokens set only the lengths; a single token such as "Password()" or
                // "Password(8)" keeps all the defaults without an error.
                if (toks.Length == 2)
                {
                    pType.MinLength = int.Parse(toks[0]);
                    pType.MaxLength = int.Parse(toks[1]);
                }
                else if (toks.Length == 3)
                {
                    pType.MinLength = int.Parse(toks[0]);
                    pType.MaxLength = int.Parse(toks[1]);
                    // Only the first character of the third token is used; an empty token such as
                    // "Password(1,8,)" throws IndexOutOfRangeException.
                    pType.MaskChar = toks[2][0];
                }
                else if (toks.Length > 3)
                {
                    throw new FormatException();
                }
                


                if (pType.MinLength > pType.MaxLength)
                    throw new FormatException();

                return pType;
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            // The output reads like "Password(0,4000,*)" and parses back to the same settings.
            return "Password(" + MinLength.ToString() + "," + MaxLength.ToString() + "," + MaskChar + ")";
        }

        /// <summary>
        /// Convert the input string to string and output.
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the converted input value</param>
        /// <returns>false iff the value can't be parsed into a string type of specified lengths</returns>
        public bool TryConvert(string value, out string output)
        {
            output = null;
            // Null or empty always passes, even when MinLength is above zero.
            if (!String.IsNullOrEmpty(value))
            {
                string tmp = value;

                // Both length limits are inclusive: with the range 4 to 8, a password of 8
                // characters passes and one of 9 fails.
                if (tmp.Length > MaxLength || tmp.Length < MinLength)
                {
                    return false;
                }

                output = tmp;
            }

            return true;
        }

        /// <summary>
        /// Converts the value to its actual value as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to convert</param>
        /// <returns>an instance of string</returns>
        public override object Convert(string value)
        {
            string result;
            if (!TryConvert(value, out result))
            {
                throw new ArgumentException("value");
            }

            return result;
        }

        /// <summary>
        /// Determines whether the input value can be converted as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to be tested</param>
        /// <returns>true iff the value can be converted</returns>
        public override bool IsConvertable(string value)
        {
            string result;
            return TryConvert(value, out result);
        }

        /// <summary>
        /// Determines whether the input value is of correct type in terms of the property type
        /// </summary>
        /// <param name="original">the input object to be tested</param>
        /// <returns>true iff the input is null or a string</returns>
        public override bool IsEncodable(object original)
        {
            return original is string || original == null;
        }

        /// <summary>
        /// Encode the input object value to a printable string
        /// </summary>
        /// <param name="original">the input original: an instance of string</param>
        /// <returns>a printable password string</returns>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }
            else
            {
                // The stored text is returned as is; MaskChar is not applied here.
                return original.ToString();
            }
        }
    }
}
