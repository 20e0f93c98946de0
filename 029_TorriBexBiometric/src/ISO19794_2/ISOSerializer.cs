/*
 * Writes and reads fingerprint templates in the ISO byte layout. Serialize writes a fixed header
 * through a BigEndianWriter and then each view with its minutiae via SerializeISOViews.
 * Deserialize scans forward to the four-byte format marker with ISOConsumeHeader, reads the same
 * header fields in the same order and rebuilds the views with DeserializeISOViews. The header
 * scanner and view writer are internal so the PIV serializer can reuse them. Multi-byte numbers
 * are big-endian on the wire, and the minutia type bits are packed into the top of the X
 * coordinate.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using TorriBex.Biometric;
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.ISO19794_2
{
    public class ISOSerializer: TemplateSerializer
    {
        public override void Serialize(PrintSetTemplate template, Stream s)
        {
            // The template must be an ISOTemplate; any other type leaves this null, and the length
            // computation that follows throws.
            var isoTemplate = template as ISOTemplate;
            // Sum of:
            // Length of header     24 bytes
            // 6 bytes for the # of minutia of each fingerprint.
            // 6 bytes for each minutia recorded.
            int numBytesAfterHeader = 24 + isoTemplate.Count * 6 + isoTemplate.Sum(x => x.Count) * 6;
            // The writer owns the stream, so disposing it at the end of this block also closes the
            // caller's stream s.
            using (var br = new BigEndianWriter(s))
            {
                br.Write(isoTemplate.Format);
                br.Write(isoTemplate.Version);
                // With two views of 10 and 12 minutiae, the value is 24 + 2*6 + 22*6 = 168,
                // written as four bytes.
                br.Write((uint)numBytesAfterHeader);
                br.Write(isoTemplate.CaptureEquipment);
                br.Write((UInt16)isoTemplate.SizeX);
                br.Write((UInt16)isoTemplate.SizeY);
                br.Write((UInt16)isoTemplate.ResolutionX);
                br.Write((UInt16)isoTemplate.ResolutionY);
                // The view count is cast to a byte, so only 0 to 255 views can be read back
                // correctly.
                br.Write((byte)isoTemplate.Count);
                br.Write((byte)0); // Extended Data Block Length    Currently not used so no data is in this field.

                SerializeISOViews(isoTemplate, br);    
            }
        }

        public override PrintSetTemplate Deserialize(Stream s)
        {
            using (var br = new BigEndianReader(new BinaryReader(s)))
            {
                var t = new ISOTemplate();
                // Bytes before the format marker are skipped, so the header fields below are read
                // from just after it.
                ISOConsumeHeader(t, br);
                t.Version = br.ReadBytes(4);
                // Reads past the four-byte length that Serialize writes, so the fields that follow
                // line up.
                var dataLength = br.ReadBytes(4);
                t.CaptureEquipment = br.ReadUInt16();
                t.SizeX = br.ReadUInt16();
                t.SizeY = br.ReadUInt16();
                t.ResolutionX = br.ReadUInt16();
                t.ResolutionY = br.ReadUInt16();
                var viewCount = (int)br.ReadByte();
                // Skips the single extended-length byte that Serialize writes as zero.
                br.ReadByte();
                DeserializeISOViews(t, br, viewCount);
                return t;
            }
        }

        /// <summary>
        /// Reads one byte at a time until it has seen F, M, R and NUL in a row; state counts how
        /// much of that marker has matched so far. An F in any state restarts the match at state 1,
        /// so input such as x F F M R NUL still matches. On a match, the template's Format is set
        /// to those same four bytes.
        /// </summary>
        internal static void ISOConsumeHeader(PrintSetTemplate t, BigEndianReader br)
        {
            bool headerfound = false;
            int state = 0;
            while (!headerfound)
            {
                switch (state)
                {
                    case 0:
                        var current = br.ReadByte();
                        if (current == 'F')
                            state = 1;
                        else
                            state = 0;
                        break;
                    case 1:
                        current = br.ReadByte();
                        if (current == 'F')
                            state = 1;
                        else if (current == 'M')
                            state = 2;
                        else
                            state = 0;
                        break;
                    case 2:
                        current = br.ReadByte();
                        if (current == 'F')
                            state = 1;
                        else if (current == 'R')
                            state = 3;
                        else
                            state = 0;
                        break;
                    case 3:
                        current = br.ReadByte();
                        if (current == 'F')
                            state = 1;
                        else if (current == '\0')
                        {
                            state = 4;
                            headerfound = true;
                            t.Format = new byte[] { 0x46, 0x4D, 0x52, 0x00 };
                        }
                        else
                            state = 0;
                        break;
                }
            }
        }

        /// <summary>
        /// BitConverter reads the two bytes in host order and NetworkToHostOrder swaps them on a
        /// little-endian host, so data[0] becomes the high byte: {0x01, 0x2C} gives 300.
        /// </summary>
        internal static UInt16 ParseUInt16(byte[] data)
        {
            return (UInt16)System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt16(data, 0));
        }

        /// <summary>
        /// For each view, writes four bytes (position, packed id and capture type, quality, minutia
        /// count), then six bytes per minutia, then a two-byte zero extended length. PivSerializer
        /// calls this too.
        /// </summary>
        internal static void SerializeISOViews(PrintSetTemplate t, BigEndianWriter bw)
        {
            foreach (var item in t)
            {
                bw.Write((byte)item.Position);
                // The id number goes in the high nibble and the capture type in the low nibble: id
                // 1 and type 2 give 0x12.
                int val = item.IdNumber << 4;
                // Only allow half of the bits on the original byte.
                val |= item.CaptureType;
                bw.Write((byte)val);
                bw.Write((byte)item.Quality);
                // The minutia count is cast to a byte, matching the single byte that
                // DeserializeISOViews reads back.
                bw.Write((byte)item.Count);
                foreach (var printMinutia in item)
                {
                    // On a little-endian host, locBytes is {low, high}. The swap below puts the
                    // high byte first with the type bits ORed in, so X = 300 (0x012C) is written
                    // as {Type | 0x01, 0x2C}. The type must sit only in the top two bits, which
                    // the reader masks with 0xC0.
                    var locBytes = BitConverter.GetBytes((UInt16)printMinutia.LocationX);
                    var firstByte = locBytes[0];
                    locBytes[0] = (byte)((byte)printMinutia.Type | locBytes[1]);
                    locBytes[1] = firstByte;
                    bw.Write(locBytes);
                    bw.Write((UInt16)printMinutia.LocationY);
                    // Only the low byte of AngleValue is written, so raw angle steps must be
                    // within 0 to 255.
                    bw.Write((byte)printMinutia.AngleValue);
                    bw.Write((byte)printMinutia.Quality);
                }
                bw.Write((UInt16)0); // No extended data block present in the current version of this SDK
            }
        }

        private static void DeserializeISOViews(PrintSetTemplate t, BigEndianReader br, int viewCount)
        {
            for (int i = 0; i < viewCount; i++)
            {
                var pv = new ISOPrintView();
                pv.Position = br.ReadByte();
                var data = br.ReadByte();
                // Reverses the packing done in SerializeISOViews: 0x12 gives id 1 and capture type
                // 2.
                pv.IdNumber = (data & 0xF0) >> 4; 
                pv.CaptureType = data & 0x0F;
                pv.Quality = br.ReadByte();
                int minutiae = br.ReadByte();
                for (int j = 0; j < minutiae; j++)
                {    
                    var pm = new ISOPrintMinutia();

                    //Byte 0   MSB Defined by type
                    //Byte 1  
                    //Byte 2   MSB Reserved===0
                    var b = br.ReadBytes(2);
                    // The top two bits of the first byte hold the type; the low six bits plus the
                    // second byte hold X, which limits X to 0 to 16383.
                    pm.Type = (MinutiaType)(b[0] & 0xC0);
                    var convert = new byte[] { (byte)(b[0] & 0x3F), b[1] };
                    pm.LocationX = ParseUInt16(convert);
                    //Byte 3
                    //Byte 4   MSB Reserved===0
                    b = br.ReadBytes(2);
                    // The top two bits of Y's first byte are masked off in the same way.
                    convert = new byte[] { (byte)(b[0] & 0x3F), b[1] };
                    pm.LocationY = ParseUInt16(convert);
                        
                    //Byte 5
                    pm.AngleValue = br.ReadByte();
                    //Byte 6
                    pm.Quality = br.ReadByte();
                    // add minutiae to print view
                    pv.Add(pm);
                }
                // A positive extended-block length makes the reader skip that many bytes; the zero
                // that Serialize writes skips nothing.
                int extendedDataBlockSize = br.ReadInt16();
                if (extendedDataBlockSize > 0)
                    br.ReadBytes(extendedDataBlockSize);
                t.Add(pv);
            }
        }
    }
}
