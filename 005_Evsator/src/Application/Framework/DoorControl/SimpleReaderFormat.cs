/*
 * Describes one card-reader bit format by name, bit format string, parity mask, bit count and a
 * modifiable flag. The parameterless constructor serves deserialization. The other two
 * constructors fill every field, either from arguments or by copying another format. The string
 * properties never return null.
 */
using System.Diagnostics.CodeAnalysis;
using System.Reflection;

namespace Evsator.Application.Framework.DoorControl
{
    [SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses", Justification = "Instances are created via deserialization")]
    [SuppressMessage("SmartAssembly.Attributes", "ObfuscateAttribute", Justification = "Class is XML serialized")]
    [Obfuscation]
    public class SimpleReaderFormat : IReaderFormat
    {
        #region Constructors
        public SimpleReaderFormat() { }
        public SimpleReaderFormat(string name, string bitFormat, string parityMask, bool modifiable, int bitCount)
        {
            this.name = name;
            this.bitFormat = bitFormat;
            this.parityMask = parityMask;
            this.modifiable = modifiable;
            this.bitCount = bitCount;
        }
        /// <summary>
        /// The source must be non-null, since its members are read without a check.
        /// </summary>
        public SimpleReaderFormat(IReaderFormat other)
        {
            name = other.Name;
            bitFormat = other.BitFormat;
            parityMask = other.ParityMask;
            modifiable = other.Modifiable;
            bitCount = other.BitCount;
        }
        #endregion Constructors
        public override string ToString()
        {
            return name;
        }

        #region IReaderFormat Members
        private int bitCount;
        public int BitCount
        {
            get { return this.bitCount; }
            set { this.bitCount = value; }
        }

        /// <summary>
        /// BitFormat, Name and ParityMask turn null into an empty string. The setters do this on
        /// write, and the getters do it on read for nulls stored directly by the five-argument
        /// constructor.
        /// </summary>
        private string bitFormat = string.Empty;
        public string BitFormat
        {
            get { return this.bitFormat ?? string.Empty; }
            set { this.bitFormat = value ?? string.Empty; }
        }

        /// <summary>
        /// This field is readonly, so only the two filling constructors set it; an object made by
        /// the parameterless constructor reports false.
        /// </summary>
        private readonly bool modifiable;
        public bool Modifiable
        {
            get { return this.modifiable; }
        }

        private string name = string.Empty;
        public string Name
        {
            get { return this.name ?? string.Empty; }
            set { this.name = value ?? string.Empty; }
        }

        private string parityMask = string.Empty;
        public string ParityMask
        {
            get { return this.parityMask ?? string.Empty; }
            set { this.parityMask = value ?? string.Empty; }
        }

        #endregion
    }
}
