using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing device file path
    /// </summary>
    public class FilePathPropertyType : StringPropertyType
    {
        private readonly string[] values;

        /// <summary>
        /// Constructor with no list of mime types returns property type which can hold any valid file path
        /// </summary>
        public FilePathPropertyType()
        {
            // An empty mime list means no restriction on the file path; Parse returns this form
            // for a bare "FilePath".
            values = new string[0];
        }

        /// <summary>
        /// Constructor with list of mime types
        /// </summary>
        /// <param name="mimeTypes"></param>
        public FilePathPropertyType(IEnumerable<string> mimeTypes)
        {
            // The sequence is copied once here, so later changes to the caller's collection do not
            // reach this type.
            values = mimeTypes.ToArray();
        }

        /// <summary>
        /// List of file mime types as defined by Internet Media Types (http://en.wikipedia.org/wiki/Internet_media_type)
        /// </summary>
        public ReadOnlyCollection<string> MimeTypes
        {
            // Each call builds a fresh read-only copy, so callers can never change the stored mime
            // list.
            get { return values.ToList().AsReadOnly(); }
        }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance for Constant values.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "FilePath(.png,.jpeg,***any extension separated by comma***)"</param>
        /// <returns>an instance of File Path Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static FilePathPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            // The bare keyword is matched case-insensitively; "filepath" gives the same
            // unrestricted type.
            if (String.Equals(typeString, "FilePath", StringComparison.InvariantCultureIgnoreCase))
            {
                return new FilePathPropertyType();
            }

            if (typeString.StartsWith("FilePath(", StringComparison.InvariantCultureIgnoreCase))
            {
                List<string> values = new List<string>();

                // Only the first '(' and first ')' are used, so any text after the first ')' is
                // ignored.
                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                if (end < 0)
                    throw new FormatException();

                // Tokens are kept as written with no trimming, so "FilePath(.png, .jpeg)" stores "
                // .jpeg" with its leading space.
                string content = typeString.Substring(start + 1, end - start - 1);
                // "FilePath()" splits into one empty token, so the list holds a single empty
                // string rather than nothing.
                string[] toks = content.Split(',');

                foreach (string tok in toks)
                {
                    values.Add(tok);
                }

                return new FilePathPropertyType(values);
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            // The mime list is written in the same form that Parse reads, so parsing this string
            // gives back the same restriction.
            if (values.Length == 0)
                return "FilePath";
            return "FilePath(" + String.Join(",", values) + ")";
        }

    }
}
