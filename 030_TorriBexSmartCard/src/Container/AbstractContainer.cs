using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container
{
    /// <summary>
    /// Base of every container: keeps the elements read from the card by name, and gives them out
    /// as bytes, text or dates.
    /// </summary>
    public abstract class AbstractContainer : IContainer
    {
        private readonly Dictionary<string, ContainerElement> elements = new Dictionary<string, ContainerElement>();

        /// <summary>
        /// Date forms found on cards: "20301231" and "2030DEC31"
        /// </summary>
        private static readonly string[] dateFormats = { "yyyyMMdd", "yyyyMMMdd" };

        protected AbstractContainer()
        {
        }

        public Dictionary<string, ContainerElement> Elements { get { return elements; } }

        public abstract bool Optional { get; }

        public abstract bool ReadOnly { get; }

        public abstract bool Selected { get; set; }

        public abstract bool Valid { get; protected set; }

        public abstract void Read(IReader reader);

        public abstract bool Validate(IReader reader);

        public abstract void Write(IReader reader);

        /// <summary>
        /// Stores an element under its name; a later element of the same name replaces it.
        /// </summary>
        protected void AddElement(ContainerElement element)
        {
            elements[element.Name] = element;
        }

        /// <summary>
        /// The value of the named element, or null when it is absent
        /// </summary>
        public static byte[] GetElementAsBytes(Dictionary<string, ContainerElement> elements, string name)
        {
            ContainerElement element;
            return elements.TryGetValue(name, out element) ? element.Value : null;
        }

        /// <summary>
        /// The value of the named element as ASCII text without trailing NUL or blank characters,
        /// or null when it is absent
        /// </summary>
        public static string GetElementAsString(Dictionary<string, ContainerElement> elements, string name)
        {
            byte[] value = GetElementAsBytes(elements, name);
            return value == null ? null : Encoding.ASCII.GetString(value).TrimEnd('\0', ' ');
        }

        /// <summary>
        /// The value of the named element as a date, or null when it is absent or not a date
        /// </summary>
        public static DateTime? GetElementAsDate(Dictionary<string, ContainerElement> elements, string name)
        {
            string text = GetElementAsString(elements, name);
            DateTime date;
            if (text != null && DateTime.TryParseExact(text.Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                return date;
            return null;
        }
    }
}
