using System;
using Properties = TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Parser.CBEFF
{
    /// <summary>
    /// The CbeffFaceImageHeader class represents the face images container.
    /// </summary>
    public class CbeffFaceImageHeader
    {
        private byte[] formatIdentifier = new byte[4];
        private ushort numberOfImages;
        private byte[] recordLength = new byte[4];
        private byte[] versionNumber = new byte[4];
        
        internal CbeffFaceImageHeader(System.IO.Stream buffer)
        {
            byte[] tmp = new byte[4];
            
            //Gets the header format identifier
            buffer.Read(tmp, 0, 4);
            Array.Copy(tmp, FormatIdentifier, 4);
            
            //Gets the version number
            buffer.Read(tmp, 0, 4);
            Array.Copy(tmp, VersionNumber, 4);
            
            //Gets the length of the whole structure
            buffer.Read(tmp, 0, 4);
            Array.Copy(tmp, RecordLength, 4);
            
            //Gets the number of images found 
            buffer.Read( tmp, 0, 2 );
            NumberOfImages = EndianBitConverter.FromBigEndian.ToUInt16(tmp);
        }
        
        #region Properties
        
        /// <summary>
        /// Gets the format identifier.
        /// </summary>
        public byte[] FormatIdentifier
        {
            get {return formatIdentifier; }
            set {formatIdentifier = value; }
        }
        
        /// <summary>
        /// Gets the number of images found.
        /// </summary>
        public ushort NumberOfImages
        {
            get {return numberOfImages; }
            set {numberOfImages = value; }
        }
        
        /// <summary>
        /// Gets the length of the Face Image Header.
        /// </summary>
        public byte[] RecordLength
        {
            get {return recordLength; }
            set {recordLength = value; }
        }
        
        /// <summary>
        /// Gets the format version.
        /// </summary>
        public byte[] VersionNumber
        {
            get {return versionNumber; }
            set {versionNumber = value; }
        }
        
        #endregion
    }
}
