/*
 * Holds the settings for one Wiegand converter: network address and port, delay, description,
 * default and Fascn formats, an encryption flag and key, and flags for PACS card-ID lookup and
 * selection. A new instance starts with empty strings, zero or false values and port 10001. The
 * copy constructor copies each setting from another converter through the property setters.
 */
using System.Diagnostics.CodeAnalysis;

namespace Evsator.Application.Framework.DoorControl
{
    [SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses", Justification = "Class is deserialized from XML by reflection")]
    [SuppressMessage("SmartAssembly.Attributes", "ObfuscateAttribute", Justification = "Class is XML Serialized")]
    public class SimpleWiegandConverter : IWiegandConverter
    {
        #region Constructors
        public SimpleWiegandConverter() { }
        /// <summary>
        /// Copying through the setters turns null source strings into empty strings, except
        /// DefaultFormat, which is copied as is. The source must be non-null.
        /// </summary>
        public SimpleWiegandConverter(IWiegandConverter other)
        {
            Address = other.Address;
            DefaultFormat = other.DefaultFormat;
            Delay = other.Delay;
            Description = other.Description;
            Encrypt = other.Encrypt;
            EncryptionKey = other.EncryptionKey;
            FascnFormat = other.FascnFormat;
            LookupPacsCardId = other.LookupPacsCardId;
            PortNumber = other.PortNumber;
            Selected = other.Selected;
        }
        #endregion Constructors

        #region Members
        string address = string.Empty;
        string defaultFormat = string.Empty;
        int delay;
        string description = string.Empty;
        bool encrypt;
        string encryptionKey = string.Empty;
        string fascnFormat = string.Empty;
        bool lookupPacsCardId;
        /// <summary>
        /// This default port holds until a caller or the copy constructor sets another.
        /// </summary>
        int portNumber = 10001;
        bool selected;
        #endregion Members

        #region IWiegandConverter Members

        #region NEW IN VERSION 5x.
        public string Address
        {
            get { return address ?? string.Empty; }
            set { address = value ?? string.Empty; }
        }

        /// <summary>
        /// Unlike the other string properties, this one does not replace null with an empty string,
        /// so it can return null after a null assignment.
        /// </summary>
        public string DefaultFormat
        {
            get { return defaultFormat; }
            set { defaultFormat = value; }
        }

        public int Delay
        {
            get { return delay; }
            set { delay = value; }
        }

        public string Description
        {
            get { return description ?? string.Empty; }
            set { description = value ?? string.Empty; }
        }

        public bool Encrypt
        {
            get { return encrypt; }
            set { encrypt = value; }
        }

        public string EncryptionKey
        {
            get { return encryptionKey ?? string.Empty; }
            set { encryptionKey = value ?? string.Empty; }
        }

        public string FascnFormat
        {
            get { return fascnFormat ?? string.Empty; }
            set { fascnFormat = value ?? string.Empty; }
        }

        public bool LookupPacsCardId
        {
            get { return lookupPacsCardId; }
            set { lookupPacsCardId = value; }
        }

        public int PortNumber
        {
            get { return portNumber; }
            set { portNumber = value; }
        }

        public bool Selected
        {
            get { return selected; }
            set { selected = value; }
        }
        #endregion
        #endregion
    }
}
