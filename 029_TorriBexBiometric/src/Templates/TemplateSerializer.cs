/*
 * Picks an ISO or PIV serializer for fingerprint templates. Serialize chooses by the template's
 * runtime type. Deserialize peeks at the stream, rewinds it, and hands it to the matching
 * serializer. The two serializers are created on first use and kept in static fields.
 */
using System;
using System.IO;
using System.Net;
using TorriBex.Biometric.ISO19794_2;
using TorriBex.Biometric.PACS;
using TorriBex.Biometric.PIV;
using System.Diagnostics;

namespace TorriBex.Biometric.Templates
{
    public class TemplateSerializers
    {
        static TemplateSerializer iso;
        static TemplateSerializer piv;

        /// <summary>
        /// Created on first access and reused on every later access.
        /// </summary>
        public static TemplateSerializer ISO
        {
            get
            {
                if (iso == null)
                {
                    iso = new ISOSerializer();
                }
                return iso;
            }
        }

        public static TemplateSerializer PIV
        {
            get
            {
                if (piv == null)
                {
                    piv = new PivSerializer();
                }
                return piv;
            }
        }

        /// <summary>
        /// The choice is made only by runtime type; any other template type throws
        /// NotSupportedException.
        /// </summary>
        public static void Serialize(PrintSetTemplate t, Stream s)
        {
            if (t is ISOTemplate)
            {
                ISO.Serialize(t, s);
            }
            else if (t is PiVTemplate)
            {
                PIV.Serialize(t, s);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// The stream must be seekable because it is read twice, first to probe and then from the
        /// start. A header shorter than 4 bytes, or a zero in the 20th byte after the header,
        /// selects ISO; anything else goes to PIV.
        /// </summary>
        public static PrintSetTemplate Deserialize(Stream s)
        {
            if (s.CanSeek == false)
            {
                throw new ArgumentException();
            }
            long originalPosition = s.Position;
            bool? firstIsIso = null;
            using (BigEndianReader r = new BigEndianReader(s, false))
            {
                ISOTemplate ISOtemplate = new ISOTemplate();
                ISOSerializer.ISOConsumeHeader(ISOtemplate, r);
                if ((originalPosition + 4) > s.Position)
                {
                    Debug.WriteLine("TorriBex.Biometric.TemplateSerializers::Deserialze - ISOConsumeHeader did not consume expected 4 bytes", "Warning");
                    firstIsIso = true;
                }
                else
                {
                    byte[] bits = r.ReadBytes(20);
                    if (bits[19] == (byte)0)
                    {
                        firstIsIso = true;
                    }
                }
            }

            // Rewinding to the original position lets the chosen serializer read the header
            // itself.
            s.Seek(originalPosition, SeekOrigin.Begin);
            if (firstIsIso == true)
            {
                return ISO.Deserialize(s);
            }
            else
            {
                return PIV.Deserialize(s);
            }
        }
    }

    public abstract class TemplateSerializer
    {
        public abstract void Serialize(PrintSetTemplate t, Stream s);
        public abstract PrintSetTemplate Deserialize(Stream s);

        /// <summary>
        /// Casting through short keeps the bit pattern, so only the byte order changes; on a
        /// little-endian host, 0x0102 becomes 0x0201.
        /// </summary>
        internal static ushort ConvertToHost(ushort data)
        {
            return (ushort)IPAddress.NetworkToHostOrder((short)data);
        }

        internal static uint ConvertToHost(uint data)
        {
            return (uint)IPAddress.NetworkToHostOrder((int)data);
        }

        internal static ushort ConvertToTemplate(ushort data)
        {
            return (ushort)IPAddress.HostToNetworkOrder((short)data);
        }
    }
}
