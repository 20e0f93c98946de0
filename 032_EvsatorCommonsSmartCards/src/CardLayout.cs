/*
 * Describes a smart card's storage layout: named data elements, grouped into containers, grouped
 * into one layout. Each element has a byte ID, a data converter and a type. Container and
 * CardLayout build their name lookups once, in the constructor, so later changes to the passed
 * lists are not reflected in them. CardLayout also maps each element object back to its container,
 * which GetFullElementName uses to build a dotted name.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;

namespace Evsator.Commons.SmartCards
{
    using dict_CardElementName_Element = Dictionary<string, Element>;
    using dict_Element_Container = Dictionary<Element, Container>;
    using dict_CardContainersName_Container = Dictionary<string, Container>;

    /// <summary>
    /// Has no Equals or GetHashCode override, so the element-to-container map in CardLayout matches
    /// elements by reference, not by name or ID.
    /// </summary>
    public class Element
    {
        private readonly byte id;
        private readonly IDataConverter converter;
        private readonly string name;
        private readonly Types type;

        public enum Types
        {
            Generic = 0,
            Photo = 1,
            Fingerprint = 2,
            RequiredCertificate = 3,
            OptionalCertificate = 4,
            ID = 5,
            ExpirationDate = 6,
            CardholderName = 7
        }

        public byte ID => id;

        public IDataConverter DataConverter => converter;

        public string Name => name;

        public Types Type => type;

        /// <summary>
        /// Defaults to an ASCII string converter and the Generic type.
        /// </summary>
        public Element(string name, byte id)
            : this(name, id, new AsciiStringConverter(), Types.Generic)
        {
        }

        public Element(string name, byte id, IDataConverter converter)
            : this(name, id, converter, Types.Generic)
        {
        }

        public Element(string name, byte id, IDataConverter converter, Types type)
        {
            this.name = name;
            this.id = id;
            this.converter = converter;
            this.type = type;
        }
    }

    public class Container
    {
        private readonly string name;
        private readonly byte[] id;
        private readonly bool requiresPin;
        private readonly IList<Element> elements;
        /// <summary>
        /// Filled by the constructor; if two elements share a name, the later one wins, and a null
        /// name throws.
        /// </summary>
        private readonly dict_CardElementName_Element elementNames = new dict_CardElementName_Element();

        public string Name { get { return name; } }

        public byte[] ID { get { return id; } }

        public bool RequiresPin { get { return requiresPin; } }

        public IList<Element> Elements { get { return elements; } }

        public Container(string name, byte[] id, bool requiresPin, IList<Element> elements)
        {
            this.name = name;
            this.id = id;
            this.requiresPin = requiresPin;
            this.elements = elements;
            foreach (Element element in elements)
            {
                elementNames[element.Name] = element;
            }
        }

        /// <summary>
        /// Throws KeyNotFoundException for a name not in this container.
        /// </summary>
        public Element GetElementByName(string elementName)
        {
            return elementNames[elementName];
        }
    }

    public class CardLayout
    {
        private readonly string type;
        private readonly IList<Container> containers;
        private readonly dict_CardContainersName_Container containerNames = new dict_CardContainersName_Container();

        /// <summary>
        /// If one element object sits in two containers, it maps to the one listed last.
        /// </summary>
        private readonly dict_Element_Container elementContainerMap = new dict_Element_Container();

        public string Type { get { return type; } }

        public IList<Container> Containers { get { return containers; } }

        public CardLayout(string type, IList<Container> containers)
        {
            this.type = type;
            this.containers = containers;
            foreach (Container container in containers)
            {
                // Duplicate container names overwrite earlier entries, so lookup returns the last
                // one.
                containerNames[container.Name] = container;
                foreach (Element element in container.Elements)
                    elementContainerMap[element] = container;
            }
        }

        public Container GetContainerByName(string name)
        {
            return containerNames[name];
        }

        /// <summary>
        /// Throws KeyNotFoundException if the element is in none of this layout's containers.
        /// </summary>
        public Container GetElementsContainer(Element element)
        {
            return elementContainerMap[element];
        }

        /// <summary>
        /// For example, element "Image" in container "Photo" gives "Photo.Image"; an empty or null
        /// element name gives just "Photo".
        /// </summary>
        public string GetFullElementName(Element element)
        {
            return GetElementsContainer(element).Name + (!string.IsNullOrEmpty(element.Name) ? "." + element.Name : "");
        }
    }
}
