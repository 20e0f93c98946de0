using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Represents a TWIC privacy key and includes all of the meta data associated
    /// </summary>
    [Obfuscation]
    public class TwicPrivacyKey : ITwicPrivacyKey
    {
        /// <summary>
        /// The setter stores the array reference as given, so later changes to that array by the
        /// caller show through TpkBytes.
        /// </summary>
        private byte[] tpkBytes;
        private byte algorithmIdentifier;
        private byte keyIndex;

        /// <summary>
        /// Gets or sets the TPK that is found on all TWIC cards
        /// </summary>
        public byte[] TpkBytes
        {
            get
            {
                return tpkBytes;
            }
            set
            {
                tpkBytes = value;
            }
        }

        /// <summary>
        /// Gets or sets the algorithm identifier which will tell the application
        /// how to interpret the meta data from the key file.
        /// </summary>
        public byte AlgorithmIdentifier
        {
            get
            {
                return algorithmIdentifier;
            }
            set
            {
                algorithmIdentifier = value;
            }
        }

        /// <summary>
        /// Gets or sets the key index (0 or 1) that will typically correspond to the TPK
        /// Key 2 index
        /// </summary>
        public byte KeyIndex
        {
            get
            {
                return keyIndex;
            }
            // Any byte is accepted here; nothing limits the value to 0 or 1.
            set
            {
                keyIndex = value;
            }
        }
    }
}
