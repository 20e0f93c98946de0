using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

namespace TorriBex.Data
{
    /// <summary>
    /// File Device Property Type.
    /// </summary>
    public class FilePropertyType : DevicePropertyType
    {
        private const string MimeGeneralFile = "application/octet-stream";
        private const string MimeImageGeneral = "image/unknown";
        private const string MimeTextFile = "text/plain";

        /// <summary>
        /// Order matters: callers try these mime types in sequence when decoding, so the first
        /// entry is tried first.
        /// </summary>
        private List<string> mimeTypes = new List<string>(); //a list of sensible mime types to try (in order) in attempting to decode data

        /// <summary>
        /// Constructor taking 1 or more mime types
        /// </summary>
        /// <param name="mimeType">mime types should be in format  'application/octet-stream' etc.  
        /// If not specified, the property applies 'application/octet-stream' to the data.
        /// <seealso cref="http://en.wikipedia.org/wiki/Internet_media_type"/>
        /// </param>
        public FilePropertyType(params string[] mimeType)
            : base(typeof(byte[]))
        {
            // A call with no arguments adds nothing and leaves the list empty; only the
            // parameterless constructor supplies the octet-stream default.
            MimeTypes.AddRange(mimeType);
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public FilePropertyType() : this(MimeGeneralFile)
        {
        }

        /// <summary>
        /// List of file mime types as defined by Internet Media Types (http://en.wikipedia.org/wiki/Internet_media_type)
        /// </summary>
        public List<string> MimeTypes
        {
            // The live list is returned, so callers can add or remove mime types after
            // construction.
            get { return mimeTypes; }
        }

        /// <summary>
        /// Parse the input string and return a File Device Property Type instance.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "File(mimeType)"</param>
        /// <returns>an instance of File Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static FilePropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            if (typeString.StartsWith("File(", StringComparison.InvariantCultureIgnoreCase))
            {
                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                if (end < 0)
                    throw new FormatException();

                // With "File()" the content is empty, which falls through to the octet-stream
                // default below.
                string content = typeString.Substring(start + 1, end - start - 1);

                if (!String.IsNullOrEmpty(content))
                {
                    // Mime tokens are not trimmed, so "File(a, b)" stores " b" with a leading
                    // space.
                    string[] toks = content.Split(',');
                    return new FilePropertyType(toks);
                }

                return new FilePropertyType();
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        /// <seealso cref="http://en.wikipedia.org/wiki/Internet_media_type"/>
        public override string ToString()
        {
            // The output reads like "File(image/png,text/plain)" and parses back to the same mime
            // list.
            StringBuilder typeDescriptor = new StringBuilder("File(");
            bool start = false;

            foreach (string mimeType in mimeTypes)
            {
                if (start)
                {
                    typeDescriptor.Append(",");
                }
                else
                {
                    start = true;
                }

                typeDescriptor.Append(mimeType);
            }

            typeDescriptor.Append(")");

            return typeDescriptor.ToString();
        }

        /// <summary>
        /// Convert the base-64 encoded input value to raw data
        /// </summary>
        /// <param name="value">base-64 encoded input</param>
        /// <param name="output">the output raw data</param>
        /// <returns>true iff the input value conforms to file property type format</returns>
        public bool TryConvert(string value, out byte[] output)
        {
            output = null;
            // Null or empty input counts as a valid value that decodes to null, not to an empty
            // array.
            if (!String.IsNullOrEmpty(value))
            {
                try
                {
                    UTF8Encoding encoder = new UTF8Encoding();
                    encoder.GetDecoder();

                    // Any base-64 format error is caught below and turned into a false result.
                    output = System.Convert.FromBase64String(value);
                }
                catch (Exception)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Converts base-64 encoded input to raw data as dictated by the property type.
        /// </summary>
        /// <param name="value">base-64 encoded input</param>
        /// <returns>an instance of byte array</returns>
        /// <exception cref="ArgumentException">thrown when the input data does not conform to the property type's value format</exception>
        public override object Convert(string value)
        {
            byte[] result;
            if (!TryConvert(value, out result))
            {
                throw new ArgumentException("value");
            }

            return result;
        }

        /// <summary>
        /// Determines whether the input value can be converted as dictated by the property type.
        /// </summary>
        /// <param name="value">base-64 encoded input</param>
        /// <returns>true iff the value can be converted</returns>
        public override bool IsConvertable(string value)
        {
            byte[] result;
            return TryConvert(value, out result);
        }

        /// <summary>
        /// Encode the value to a printable character set conforms to file property type as represented in Base-64
        /// </summary>
        /// <param name="original">the input original: byte[]</param>
        /// <returns>base-64 encoded string</returns>
        public override string Encode(object original)
        {
            // Null encodes to an empty string, which TryConvert in turn reads back as null.
            if (original == null)
            {
                return string.Empty;
            }

            if (original is byte[])
            {
                string buffer = System.Convert.ToBase64String((byte[])original);
                return buffer;
            }
            else
            {
                // Any type other than byte[] or null is refused here; IsEncodable gives the same
                // answer without throwing.
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Determines whether the input value is of correct type in terms of the property type
        /// </summary>
        /// <param name="original">the input object to be tested</param>
        /// <returns>true iff the input is null or a byte array</returns>
        public override bool IsEncodable(object original)
        {
            return (original is byte[]) || original == null;
        }
        /// <summary>
        /// Encode the value to a printable character set conforms to file property type as represented in Base-64
        /// </summary>
        /// <param name="original">the input original: byte[]</param>
        /// <returns>base-64 encoded string</returns>
        public string Encode(byte[] original)
        {
            
            // Matching the object overload: null becomes an empty string.
            if (original == null)
            {
                return string.Empty;
            }

            string buffer = System.Convert.ToBase64String(original);
            return buffer;        
        }

    }
}
