/*
 * Writes and reads templates in the PIV layout: the ISO layout with a two-byte length and two
 * 2-byte product id fields in the header. Serialize reuses ISOSerializer's SerializeISOViews, and
 * Deserialize reuses its ISOConsumeHeader. Views are read by a local copy of the ISO view reader
 * that builds PIV views and minutiae, so angle bytes are kept as raw PIV steps.
 */
using System;
using System.Linq;
using System.IO;
using TorriBex.Biometric;
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.PIV
{
    public class PivSerializer: TorriBex.Biometric.Templates.TemplateSerializer
    {
        public override void Serialize(PrintSetTemplate template, Stream s)
        {            
            // The template must be a PiVTemplate, or the length computation that follows throws on
            // null.
            var pivTemplate = template as PiVTemplate;
            // Sum of:
            // Length of header     26
            // 6 bytes for the # of minutia of each fingerprint.
            // 6 bytes for each minutia recorded.
            var numBytesAfterHeader = (UInt16)(26 + pivTemplate.Count * 6 + pivTemplate.Sum(x => x.Count) * 6);
            // The writer owns s, so the caller's stream is closed when this block ends.
            using (var br = new BigEndianWriter(s))
            {
                br.Write(pivTemplate.Format);
                br.Write(pivTemplate.Version);
                // The length is written as two bytes. Two views with 10 and 12 minutiae give 26 +
                // 2*6 + 22*6 = 170.
                br.Write(numBytesAfterHeader);
                // Each product id array is written whole, so its length sets the byte count; the
                // constructor makes each two bytes.
                br.Write(pivTemplate.CBEFFProductIdOwner);
                br.Write(pivTemplate.CBEFFProductIdType);
                br.Write(pivTemplate.CaptureEquipment);
                br.Write((UInt16)pivTemplate.SizeX);
                br.Write((UInt16)pivTemplate.SizeY);
                br.Write((UInt16)pivTemplate.ResolutionX);
                br.Write((UInt16)pivTemplate.ResolutionY);
                br.Write((byte)pivTemplate.Count);
                br.Write((byte)0); // Extended Data Block Length    Currently not used so no data is in this field.

                ISO19794_2.ISOSerializer.SerializeISOViews(pivTemplate, br);    
            }
        }


        public override PrintSetTemplate Deserialize(Stream s)
        {
            var br= new BigEndianReader(s);

            var t = new PiVTemplate();
            // Skips ahead to the format marker in the same way as the ISO reader.
            ISO19794_2.ISOSerializer.ISOConsumeHeader(t, br);
            t.Version = br.ReadBytes(4);
            // consume reserved field.
            var reserved = br.ReadBytes(2);
            
            // The two reserved bytes just read sit where Serialize writes the length; the id reads
            // that follow match the order Serialize writes them.
            t.CBEFFProductIdOwner = br.ReadBytes(2);
            t.CBEFFProductIdType = br.ReadBytes(2);
            t.CaptureEquipment = br.ReadUInt16();
            t.SizeX = br.ReadUInt16();
            t.SizeY = br.ReadUInt16();
            t.ResolutionX = br.ReadUInt16();
            t.ResolutionY = br.ReadUInt16();
            var viewCount = (int)br.ReadByte();
            br.ReadByte();
            DeserializePivViews(t, br, viewCount);
            return t;
        }


        internal static UInt16 ParseUInt16(byte[] data)
        {
            // Same host-order read and swap as the ISO version: {0x01, 0x2C} gives 300.
            return (UInt16)System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt16(data, 0));
        }

        private static void DeserializePivViews(PrintSetTemplate t, BigEndianReader br, int viewCount)
        {
            for (int i = 0; i < viewCount; i++)
            {
                var pv = new PivPrintView();
                pv.Position = br.ReadByte();
                var data = br.ReadByte();
                pv.IdNumber = (data & 0xF0) >> 4;
                pv.CaptureType = data & 0x0F;
                pv.Quality = br.ReadByte();
                int minutiae = br.ReadByte();
                for (int j = 0; j < minutiae; j++)
                {    
                    var pm = new PivPrintMinutia();

                    //Byte 0   MSB Defined by type
                    //Byte 1  
                    //Byte 2   MSB Reserved===0
                    var b = br.ReadBytes(2);
                    // The type comes from the top two bits and X from the remaining fourteen bits,
                    // as in the ISO reader.
                    pm.Type = (MinutiaType)(b[0] & 0xC0);
                    var convert = new byte[] { (byte)(b[0] & 0x3F), b[1] };
                    pm.LocationX = ParseUInt16(convert);
                    //Byte 3
                    //Byte 4   MSB Reserved===0
                    b = br.ReadBytes(2);
                    convert = new byte[] { (byte)(b[0] & 0x3F), b[1] };
                    pm.LocationY = ParseUInt16(convert);
                        
                    //Byte 5
                    pm.AngleValue = br.ReadByte();
                    //Byte 6
                    pm.Quality = br.ReadByte();
                    // add minutiae to print view
                    pv.Add(pm);
                }
                // After each view, a positive extended-block length makes the reader skip that
                // many bytes.
                int extendedDataBlockSize = br.ReadInt16();
                if (extendedDataBlockSize > 0)
                    br.ReadBytes(extendedDataBlockSize);
                t.Add(pv);
            }
        }
    }
}
