/*
 * Reads a binary record whose header is a 4-byte big-endian total length and a 1-byte IDC,
 * followed by the data bytes.
 */
using System.IO;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST Binary TYPE Record.
    /// </summary>
    public class BinaryRecord : INistRecord
    {
        public BinaryRecord() : this(0) { }
        public BinaryRecord(int type)
        {
            TYPE = type;
        }

        public int TYPE { get; protected set; }
        public int LEN { get; protected set; }
        public int IDC { get; protected set; }
        public byte[] DATA { get; protected set; }

        public void Read(Stream stream)
        {
            int length = 0;
            byte[] lenBytes = new byte[4];
            stream.Read(lenBytes, 0, lenBytes.Length);
            for (int i = 0; i < lenBytes.Length; i++)
            {
                // Big-endian accumulation: bytes 00 00 01 2C give 300.
                length = length * 0x00000100 + lenBytes[i];
            }
            LEN = length;
            IDC = stream.ReadByte();
            // The length counts the 5 header bytes, so 300 leaves 295 data bytes.
            DATA = NistUtility.GetBinaryFieldData(stream, length - 5);
        }
    }
}
