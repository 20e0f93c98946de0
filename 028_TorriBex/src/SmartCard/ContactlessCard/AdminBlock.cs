using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using TorriBex.Properties;
using TorriBex.Cryptography;

namespace TorriBex.SmartCard.ContactlessCard
{
    /// <summary>
    /// Data structure to represent contents in a secure administrative data block.
    /// </summary>
    public class AdminBlock
    {
        byte[] adminBlockData = new byte[48];
        byte[] key = new byte[8] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        /// <summary>
        /// Creates an AdminBlock instance
        /// </summary>
        /// <param name="key">The key to encrypt or decrypt the SiteId value</param>
        public AdminBlock(byte[] key)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException(Resource.KeyByteLengthExceededException, "key");
            }
            Array.Copy(key, this.key, key.Length);
            adminBlockData[0] = 0x01;
            SiteID = String.Empty;
        }

        /// <summary>
        /// Creates an AdminBlock instance
        /// </summary>
        /// <param name="key">The key to encrypt or decrypt the SiteId value</param>
        /// <param name="versionNumber">Version number</param>
        public AdminBlock(byte[] key, byte versionNumber)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException(Resource.KeyByteLengthExceededException, "key");
            }
            Array.Copy(key, this.key, key.Length);
            adminBlockData[0] = versionNumber;
            SiteID = String.Empty;
        }

        /// <summary>
        /// Creates an AdminBlock instance
        /// </summary>
        /// <param name="key">The key to encrypt or decrypt the SiteId value</param>
        /// <param name="data">Admin Block data</param>
        public AdminBlock(byte[] key, byte[] data)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException(Resource.KeyByteLengthExceededException, "key");
            }
            if (data.Length != adminBlockData.Length)
            {
                throw new ArgumentException(string.Format(Resource.AdminBlockDataByteLengthException, adminBlockData.Length), "data");
            }
            Array.Copy(key, this.key, key.Length);
            Array.Copy(data, adminBlockData, adminBlockData.Length);
        }

        /// <summary>
        /// Version number of the Admin Block.
        /// </summary>
        public byte VersionNumber
        {
            get
            {
                return adminBlockData[0x00];
            }
        }

        /// <summary>
        /// Security control flags of the Admin Block.
        /// </summary>
        public byte SecurityFlags
        {
            get
            {
                return adminBlockData[0x01];
            }
            set
            {
                adminBlockData[0x01] = value;
            }
        }

        /// <summary>
        /// Primary fingerprint template location of the Admin Block.
        /// </summary>
        public UInt16 PrimaryTemplateLocation
        {
            get
            {
                return (UInt16)((adminBlockData[0x02] << 8 & 0xFF00) | adminBlockData[0x03]);
            }
            set
            {
                adminBlockData[0x02] = (byte)((value >> 8) & 0xFF);
                adminBlockData[0x03] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Length of the template data in the primary fingerprint template location of the Admin Block.
        /// </summary>
        public UInt16 PrimaryTemplateLength
        {
            get
            {
                return (UInt16)((adminBlockData[6] << 8 & 0xFF00) | adminBlockData[7]);
            }
            set
            {
                adminBlockData[6] = (byte)((value >> 8) & 0xFF);
                adminBlockData[7] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Number of blocks that are used to store the primary fingerprint template data.
        /// </summary>
        public byte PrimaryTemplateSplitCount
        {
            get
            {
                return adminBlockData[36];
            }
            set
            {
                adminBlockData[36] = value;
            }
        }

        /// <summary>
        /// Secondary fingerprint template location of the Admin Block.
        /// </summary>
        public UInt16 SecondaryTemplateLocation
        {
            get
            {
                return (UInt16)((adminBlockData[0x04] << 8) | adminBlockData[0x05]);
            }
            set
            {
                adminBlockData[0x04] = (byte)((value >> 8) & 0xFF);
                adminBlockData[0x05] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Length of the template data in the secondary fingerprint template location of the Admin Block.
        /// </summary>
        public UInt16 SecondaryTemplateLength
        {
            get
            {
                return (UInt16)((adminBlockData[8] << 8 & 0xFF00) | adminBlockData[9]);
            }
            set
            {
                adminBlockData[8] = (byte)((value >> 8) & 0xFF);
                adminBlockData[9] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Number of blocks that are used to store the secondary fingerprint template data.
        /// </summary>
        public byte SecondaryTemplateSplitCount
        {
            get
            {
                return adminBlockData[37];
            }
            set
            {
                adminBlockData[37] = value;
            }
        }

        /// <summary>
        /// Card unclock PIN.
        /// </summary>
        public string PIN
        {
            get
            {
                string pinCode = string.Empty;
                for (int i = 0; i < 4; i++)
                {
                    if (((adminBlockData[12 + i] >> 4) & 0x0F) == 0x0F)
                        break;
                    pinCode += ((adminBlockData[12 + i] >> 4) & 0x0F);

                    if ((adminBlockData[12 + i] & 0x0F) == 0x0F)
                        break;
                    pinCode += (adminBlockData[12 + i] & 0x0F);
                }
                return pinCode;
            }
            set
            {
                if ((!string.IsNullOrEmpty(value)) && (!Regex.IsMatch(value, "^\\d+$")))
                    throw new ArgumentException(string.Format(Resource.PINNumericOnlyException, value));

                for (int i = 0; i < 4; i++)
                {
                    adminBlockData[12 + i] = 0;
                }
                if (value != null)
                {
                    for (int i = 0; i < value.Length && i < 8; i++)
                    {
                        if (i % 2 == 0)
                            adminBlockData[12 + (i / 2)] |= (byte)((((byte)value[i] - 48) << 4) & 0xF0);
                        else
                            adminBlockData[12 + (i / 2)] |= (byte)(((byte)value[i] - 48) & 0x0F);
                    }
                    for (int i = value.Length; i < 8; i++)
                    {
                        if (i % 2 == 0)
                            adminBlockData[12 + (i / 2)] |= (byte)(0xF0);
                        else
                            adminBlockData[12 + (i / 2)] |= (byte)(0x0F);
                    }
                }
            }
        }

        /// <summary>
        /// SiteId value
        /// </summary>
        public string SiteID
        {
            set
            {
                byte[] dataToBeEncrypt = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
                if (!string.IsNullOrEmpty(value))
                {
                    byte[] buf = Encoding.ASCII.GetBytes(value);
                    Array.Copy(buf, dataToBeEncrypt, buf.Length);
                }
                byte[] encrytpedBytes = new byte[16];
                byte[] prevPlainText = { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };

                using (WeakDES decD = new WeakDES())
                {
                    decD.Mode = CipherMode.ECB;
                    decD.Padding = PaddingMode.Zeros;
                    byte[] dataBlock = null;
                    for (int i = 0; i < 16; i += 8)
                    {
                        dataBlock = new byte[8];
                        using (MemoryStream ms = new MemoryStream())
                        {
                            using (ICryptoTransform encryptor = decD.CreateEncryptor(key, new byte[8]))
                            {
                                using (CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
                                {
                                    cs.Write(dataToBeEncrypt, i, 8);
                                    cs.FlushFinalBlock();

                                    Array.Copy(ms.ToArray(), 0, dataBlock, 0, 8);
                                }
                            }
                        }
                        for (int j = 0; j < 8; j++)
                        {
                            encrytpedBytes[j + i] = (byte)(dataBlock[j] ^ prevPlainText[j]);
                        }
                        Array.Copy(dataToBeEncrypt, i, prevPlainText, 0, 8);
                    }
                }

                Array.Copy(encrytpedBytes, 0, adminBlockData, 16, 16);
            }
        }

        /// <summary>
        /// Authentication mode of the Admin Block.
        /// </summary>
        public UInt16 AuthMode
        {
            get
            {
                return (UInt16)((adminBlockData[32] << 8) | adminBlockData[33]);
            }
            set
            {
                adminBlockData[32] = (byte)((value >> 8) & 0xFF);
                adminBlockData[33] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Extra person info location on the Admin Block.
        /// </summary>
        public UInt16 PersonInfoLocation
        {
            get
            {
                return (UInt16)((adminBlockData[34] << 8) | adminBlockData[35]);
            }
            set
            {
                adminBlockData[34] = (byte)((value >> 8) & 0xFF);
                adminBlockData[35] = (byte)(value & 0xFF);
            }
        }
        /// <summary>
        /// Array offset value of a split fingerprint template location of the Admin Block.
        /// </summary>
        public UInt16 SplitTemplateLocation
        {
            get
            {
                return (UInt16)((adminBlockData[0x26] << 8 & 0xFF00) | adminBlockData[0x27]);
            }
            set
            {
                adminBlockData[0x26] = (byte)((value >> 8) & 0xFF);
                adminBlockData[0x27] = (byte)(value & 0xFF);
            }
        }

        /// <summary>
        /// Fingerprint template index number of the duress finger.
        /// </summary>
        public byte DuressTemplateNumber
        {
            get
            {
                return adminBlockData[0x28];
            }
            set
            {
                adminBlockData[0x28] = value;
            }
        }

        public byte[] GetBytes()
        {
            return adminBlockData;
        }

        /// <summary>
        /// Check if a given byte array contains valid values for Admin Block SiteId.
        /// </summary>
        /// <param name="siteid">A byte array contains raw SiteId data to be verified on.</param>
        /// <returns><b>True</b> if it contains only allowed values according to specification. Otherwise return <b>False</b>.</returns>
        bool IsValidSiteId(byte[] siteid)
        {
            if ((siteid == null) || (siteid.Length != 16))
                return false;
            bool result = true;
            for (int i = 0; (result && (i < siteid.Length)); i++)
            {
                if (siteid[i] == (byte)0xFF)
                    break; // rest of the block is filled with 0xFF
                result = (siteid[i] >= 0x20) && (siteid[i] <= 0x7F); //  ASCII char range, from <Space> to <DEL>
            }

            return result;
        }
    }
}
