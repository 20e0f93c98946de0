/*
 * Reads a fixed-layout binary record: a big-endian 4-byte length, then single-byte and fixed-width
 * header fields, then the image bytes.
 */
using System.IO;
using TorriBex.Properties;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST Type-4 (Fingerprint Image) Record.
    /// </summary>
    public class Type4Record : INistRecord
    {
        public int TYPE { get; private set; }
        public int LEN { get; private set; }
        public int IDC { get; private set; }
        public int IMP { get; private set; }
        public byte[] FGP { get; private set; }
        public int ISR { get; private set; }
        /// <summary>
        /// HLL and VLL are kept as the raw 2-byte values, not converted to integers.
        /// </summary>
        public byte[] HLL { get; private set; }
        public byte[] VLL { get; private set; }
        public int GCA { get; private set; }
        public byte[] DATA { get; private set; }        

        public Type4Record()
            : base()
        {
            TYPE = 4;
        }

        public void Read(Stream stream)
        {
            int length = 0;
            byte[] lenBytes = new byte[4];
            stream.Read(lenBytes, 0, lenBytes.Length);
            for (int i = 0; i < lenBytes.Length; i++)
            {
                length = length * 0x00000100 + lenBytes[i];
            }
            LEN = length;
            IDC = stream.ReadByte();
            IMP = stream.ReadByte();
            // FGP is kept as the six raw bytes read.
            byte[] fgp = new byte[6];
            stream.Read(fgp, 0, fgp.Length);
            FGP = fgp;
            ISR = stream.ReadByte();
            byte[] hll = new byte[2];
            stream.Read(hll, 0, hll.Length);
            HLL = hll;
            byte[] vll = new byte[2];
            stream.Read(vll, 0, vll.Length);
            VLL = vll;
            GCA = stream.ReadByte();
            // The header is 4+1+1+6+1+2+2+1 = 18 bytes, all counted in LEN, so a LEN of 1018
            // leaves 1000 image bytes.
            DATA = NistUtility.GetBinaryFieldData(stream, length - 18);
        }
    }
}
