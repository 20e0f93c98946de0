/*
 * Converts a BioTemplate to and from a nested tag-length-value byte layout, supporting only
 * version 0x02. An outer 0x53 item wraps three inner items: B1 holds the template format, B2 holds
 * the position, and BA holds the raw biometric data. Serialize first builds the inner value bytes,
 * then measures them to choose how the outer length is encoded. The public extension
 * DeserializeAsBioTemplate checks for null and forwards to the private Deserialize, which walks
 * the blob with one moving pointer. Both directions throw NotSupportedException for any other
 * version number.
 */
using TorriBex.Biometric;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.ContactlessCard
{
    /// <summary>
    /// OIDS-1 specific BioTemplate serialization and deserialization logic.
    /// </summary>
    public static class BioTemplateSerializer
    {
        /// <summary>
        /// Performs the serialization of the biometric template based on version number.
        /// 
        /// Currently only supports version number 02. Exception is thrown for all other version numbers.
        /// </summary>
        /// <param name="templateRaw"></param>
        /// <param name="versionNumber"></param>
        /// <returns></returns>
        public static byte[] Serialize(this BioTemplate templateRaw, byte versionNumber)
        {
            if (templateRaw == null)
            {
                throw new ArgumentNullException("templateRaw");
            }
            // Format and Position are each written as a single byte, so values of 0xFF or above
            // are rejected here rather than being truncated by the byte casts further down.
            if ((int)templateRaw.Format >= 0xFF)
            {
                throw new ArgumentException("Unsupported Template Type", "templateRaw");
            }
            if (templateRaw.Position >= 0xFF)
            {
                throw new ArgumentException("Unsupported Template Position", "templateRaw");
            }
            if (versionNumber == 0x02)
            {
                // 53 | <LL> || B1 | 01 | <Template Format> || B2 | 01 | <Template Position> || BA | <LL> | <BioData>
                if ((templateRaw.Data.Length > 0) && (templateRaw.Data.Length < 65536))
                {
                    // The inner items are collected separately because the outer 0x53 header
                    // cannot be written until their total byte count is known.
                    List<byte> bioDataBlockValueRaw = new List<byte>();
                    List<byte> bioDataBlockRaw = new List<byte>();
                    bioDataBlockValueRaw.Add(0xB1);
                    bioDataBlockValueRaw.Add(0x01);
                    bioDataBlockValueRaw.Add((byte)templateRaw.Format);
                    bioDataBlockValueRaw.Add(0xB2);
                    bioDataBlockValueRaw.Add(0x01);
                    bioDataBlockValueRaw.Add((byte)templateRaw.Position);
                    bioDataBlockValueRaw.Add(0xBA);
                    // The length is encoded in one of three ways. Below 128 it is a single byte.
                    // From 128 to 255 it is 0x81 followed by one byte. From 256 upward it is 0x82
                    // followed by two bytes, high byte first. For example, 300 data bytes give
                    // 0x82 0x01 0x2C.
                    if (templateRaw.Data.Length < 128)
                    {
                        bioDataBlockValueRaw.Add((byte)templateRaw.Data.Length);
                    }
                    else if ((templateRaw.Data.Length >= 128) && (templateRaw.Data.Length < 256))
                    {
                        bioDataBlockValueRaw.Add(0x81);
                        bioDataBlockValueRaw.Add((byte)templateRaw.Data.Length);
                    }
                    else if (templateRaw.Data.Length >= 256)
                    {
                        bioDataBlockValueRaw.Add(0x82);
                        bioDataBlockValueRaw.Add((byte)(templateRaw.Data.Length / 256));
                        bioDataBlockValueRaw.Add((byte)(templateRaw.Data.Length % 256));
                    }
                    bioDataBlockValueRaw.AddRange(templateRaw.Data);
                    // The inner count is the seven fixed header bytes, plus one to three BA length
                    // bytes, plus the data. For 300 data bytes that is 7 + 3 + 300 = 310, so the
                    // outer header becomes 0x53 0x82 0x01 0x36.
                    int bdLength = bioDataBlockValueRaw.Count;
                    // The outer length uses the same three-way rule as the BA length above. It is
                    // applied to the whole inner count, not only to the data.
                    bioDataBlockRaw.Add(0x53);
                    if (bdLength < 128)
                    {
                        bioDataBlockRaw.Add((byte)bdLength);
                    }
                    else if ((bdLength >= 128) && (bdLength < 256))
                    {
                        bioDataBlockRaw.Add(0x81);
                        bioDataBlockRaw.Add((byte)bdLength);
                    }
                    else if (bdLength >= 256)
                    {
                        bioDataBlockRaw.Add(0x82);
                        bioDataBlockRaw.Add((byte)(bdLength / 256));
                        bioDataBlockRaw.Add((byte)(bdLength % 256));
                    }
                    // The final layout is the outer tag and its length, followed by the B1, B2 and
                    // BA items in that fixed order.
                    bioDataBlockRaw.AddRange(bioDataBlockValueRaw);
                    return bioDataBlockRaw.ToArray();
                }
                else
                {
                    // This exception covers empty data and data of 65536 bytes or more.
                    throw new ArgumentException("Data length is out of range", "templateRaw");
                }
            }
            else
            {
                throw new NotSupportedException("Unsupported version number");
            }
        }

        /// <summary>
        /// Extension helper to deserialize a raw byte array into a BioTemplate.
        /// </summary>
        /// <param name="templateBlob"></param>
        /// <param name="versionNumber"></param>
        /// <returns></returns>
        public static BioTemplate DeserializeAsBioTemplate(this byte[] templateBlob, byte versionNumber)
        {
            if (templateBlob == null)
            {
                throw new ArgumentNullException("templateBlob");
            }
            // Deserialize repeats the null check, so an external caller only reaches it through
            // this extension.
            return BioTemplateSerializer.Deserialize(templateBlob, versionNumber);
        }

        /// <summary>
        /// Performs the deserialization of the biometric template based on version number.
        /// 
        /// Currently only supports version number 02. Exception is thrown for all other version numbers.
        /// </summary>
        /// <param name="templateBlob"></param>
        /// <param name="versionNumber"></param>
        /// <returns></returns>
        private static BioTemplate Deserialize(byte[] templateBlob, byte versionNumber)
        {
            if (templateBlob == null)
            {
                throw new ArgumentNullException("templateBlob");
            }
            // blobPointer is an absolute index from the start of the blob. It is never relative to
            // the start of the value section.
            int blobPointer = 0; // reads sup-blocks inside the data block
            int bdLength = 0; // read total length of data block
            int tagValueLength = 0; // read length of biometric item within data block's value
            int byteLength = 0; // value length of bytes read after TL
            BioTemplate result = new BioTemplate();
            if (versionNumber == 0x02)
            {
                blobPointer = 0;
                // If the first byte is not 0x53 or the length byte is zero, parsing is skipped
                // entirely. In that case a BioTemplate with default values is returned instead of
                // an exception being thrown.
                if ((templateBlob[blobPointer] == 0x53) && (templateBlob[blobPointer + 1] != 0))
                {
                    // read data block length, check first byte beyond 127 limit
                    if ((templateBlob[blobPointer + 1] & 0xF0) == 0x80)
                    {
                        // trailing bytes
                        byteLength = templateBlob[blobPointer + 1] & 0x0F;
                        // Skips the tag byte and the 0x8n marker. The low nibble n then says how
                        // many big-endian length bytes follow.
                        blobPointer += 2;
                        for (int i = 0; i < byteLength; i++)
                        {
                            // Builds the length byte by byte, high byte first. For example, 0x01
                            // 0x36 gives 1 * 256 + 0x36 = 310.
                            bdLength = bdLength * 256 + templateBlob[blobPointer + i];
                        }
                        blobPointer += byteLength;
                    }
                    else
                    {
                        bdLength = templateBlob[blobPointer + 1];
                        blobPointer += 2;
                    }
                    // Items are read one at a time until the pointer, counted from the start of
                    // the blob, reaches the decoded length.
                    while (blobPointer < bdLength) // read biometric data items within the Data block
                    {
                        // Each case advances the pointer past exactly the item it consumes. Any
                        // tag other than B1, B2 or BA aborts parsing with an exception.
                        switch (templateBlob[blobPointer])
                        {
                            case 0xB1:
                                if (templateBlob[blobPointer + 1] == 0x01)
                                {
                                    // B1 and B2 must declare a value length of exactly one byte.
                                    // Any other length throws rather than skipping the item.
                                    result.Format = (TemplateType)templateBlob[blobPointer + 2];
                                    blobPointer += 3;
                                }
                                else
                                {
                                    throw new Exception("Unexpected Template Type value");
                                }
                                break;
                            case 0xB2:
                                if (templateBlob[blobPointer + 1] == 0x01)
                                {
                                    result.Position = templateBlob[blobPointer + 2];
                                    blobPointer += 3;
                                }
                                else
                                {
                                    throw new Exception("Unexpected Template Position value");
                                }
                                break;
                            // The BA length follows the same short or 0x8n long form as the outer
                            // length. A zero short-form length is treated as a parse error.
                            case 0xBA:
                                // read the length bytes
                                if ((templateBlob[blobPointer + 1] & 0xF0) == 0x80)
                                {
                                    // trailing length bytes
                                    byteLength = templateBlob[blobPointer + 1] & 0x0F;
                                    blobPointer += 2;
                                    for (int i = 0; i < byteLength; i++)
                                    {
                                        tagValueLength = tagValueLength * 256 + templateBlob[blobPointer + i];
                                    }
                                    blobPointer += byteLength;
                                }
                                else if (templateBlob[blobPointer + 1] > 0x00)
                                {
                                    tagValueLength = templateBlob[blobPointer + 1];
                                    blobPointer += 2;
                                }
                                else
                                {
                                    throw new Exception("Error parsing biometric blob.");
                                }
                                // The data is copied into a new array, so the returned template
                                // does not share storage with templateBlob.
                                byte[] data = new byte[tagValueLength];
                                Array.Copy(templateBlob, blobPointer, data, 0, tagValueLength);
                                result.Data = data;
                                blobPointer += tagValueLength;
                                break;
                            default:
                                throw new Exception("Error parsing biometric blob.");
                        }
                    }
                }
                // A B1 or B2 item that is absent leaves the matching property at its default
                // value.
                return result;
            }
            else
            {
                throw new NotSupportedException("Unsupported version number");
            }
        }
    }
}
