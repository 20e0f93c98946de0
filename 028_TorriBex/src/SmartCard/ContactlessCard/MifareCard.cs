namespace TorriBex.SmartCard.ContactlessCard
{
    using System;
    using System.IO;
    using TorriBex.SmartCard.Reader;
    using TorriBex.Utility;

    /// <summary>
    /// Mifare Classic commands through the PC/SC pseudo-APDUs (class FF) of a contactless reader.
    /// Offsets and lengths of ReadMifare/WriteMifare count data bytes: sector trailers are skipped.
    /// </summary>
    public class MifareCard
    {
        public enum PCSCVersion
        {
            UNKNOWN,
            SCM_SCL010,
            SCM_331_DI,
        }

        private const int BlockSize = 16;
        private const byte KeySlot = 0x00;

        public PCSCVersion PcscVersion { get; set; }

        /// <summary>
        /// Loads the key into the reader and authenticates the sector of the block with it
        /// (keyDesignation 1 = key A, 2 = key B).
        /// </summary>
        public bool VerifyKey(IReader reader, byte keyDesignation, byte[] key, int block)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");
            if (key == null || key.Length != 6)
                throw new ArgumentException("key");

            byte[] load = new byte[11];
            load[0] = 0xFF; load[1] = 0x82; load[2] = 0x00; load[3] = KeySlot; load[4] = 0x06;
            Array.Copy(key, 0, load, 5, 6);
            if (StatusWord(reader.ExchangeAPDU(load)) != 0x9000)
                return false;

            byte keyType = (byte)(keyDesignation == 2 ? 0x61 : 0x60);
            byte[] auth = new byte[] { 0xFF, 0x86, 0x00, 0x00, 0x05, 0x01, (byte)(block >> 8), (byte)block, keyType, KeySlot };
            return StatusWord(reader.ExchangeAPDU(auth)) == 0x9000;
        }

        /// <summary>
        /// Reads one 16-byte block of an authenticated sector; hr receives the status word.
        /// </summary>
        public byte[] ReadMifareBlock(IReader reader, int block, ref uint hr)
        {
            byte[] response = reader.ExchangeAPDU(new byte[] { 0xFF, 0xB0, (byte)(block >> 8), (byte)block, BlockSize });
            hr = StatusWord(response);
            if (hr != 0x9000 || response.Length < BlockSize + 2)
                throw new SmartCardException(string.Format("Mifare read of block {0} failed: {1:X4}", block, hr));

            byte[] data = new byte[BlockSize];
            Array.Copy(response, data, BlockSize);
            return data;
        }

        /// <summary>
        /// Writes one 16-byte block of an authenticated sector.
        /// </summary>
        public void WriteMifareBlock(IReader reader, int block, byte[] data)
        {
            byte[] command = new byte[5 + BlockSize];
            command[0] = 0xFF; command[1] = 0xD6; command[2] = (byte)(block >> 8); command[3] = (byte)block; command[4] = BlockSize;
            Array.Copy(data, 0, command, 5, Math.Min(BlockSize, data.Length));
            uint sw = StatusWord(reader.ExchangeAPDU(command));
            if (sw != 0x9000)
                throw new SmartCardException(string.Format("Mifare write of block {0} failed: {1:X4}", block, sw));
        }

        /// <summary>
        /// Returns the card UID as hex, in the order the card sends it.
        /// </summary>
        public string ReadSerialNumber(IReader reader)
        {
            byte[] response = reader.ExchangeAPDU(new byte[] { 0xFF, 0xCA, 0x00, 0x00, 0x00 });
            uint sw = StatusWord(response);
            if (sw != 0x9000)
                throw new SmartCardException(string.Format("Reading the card serial number failed: {0:X4}", sw));

            byte[] uid = new byte[response.Length - 2];
            Array.Copy(response, uid, uid.Length);
            return uid.ToHexString();
        }

        /// <summary>
        /// Reads length data bytes from data offset, authenticating each sector with the key.
        /// </summary>
        public byte[] ReadMifare(IReader reader, long length, uint offset, byte keyDesignation, byte[] key)
        {
            using (MemoryStream result = new MemoryStream())
            {
                int authenticatedSector = -1;
                uint hr = 0;
                long position = offset;
                while (result.Length < length)
                {
                    int block = DataBlockToBlock((int)(position / BlockSize));
                    authenticatedSector = Authenticate(reader, block, authenticatedSector, keyDesignation, key);
                    byte[] data = ReadMifareBlock(reader, block, ref hr);
                    int start = (int)(position % BlockSize);
                    int count = (int)Math.Min(BlockSize - start, length - result.Length);
                    result.Write(data, start, count);
                    position += count;
                }

                return result.ToArray();
            }
        }

        /// <summary>
        /// Writes length bytes of data at data offset, keeping the other bytes of partly written blocks.
        /// </summary>
        public void WriteMifare(IReader reader, byte[] data, long length, uint offset, byte keyDesignation, byte[] key)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            int authenticatedSector = -1;
            uint hr = 0;
            long written = 0;
            long position = offset;
            while (written < length)
            {
                int block = DataBlockToBlock((int)(position / BlockSize));
                authenticatedSector = Authenticate(reader, block, authenticatedSector, keyDesignation, key);
                int start = (int)(position % BlockSize);
                int count = (int)Math.Min(BlockSize - start, length - written);
                byte[] blockData = (start == 0 && count == BlockSize) ? new byte[BlockSize] : ReadMifareBlock(reader, block, ref hr);
                Array.Copy(data, written, blockData, start, count);
                WriteMifareBlock(reader, block, blockData);
                written += count;
                position += count;
            }
        }

        private int Authenticate(IReader reader, int block, int authenticatedSector, byte keyDesignation, byte[] key)
        {
            int sector = SectorOf(block);
            if (sector != authenticatedSector && !VerifyKey(reader, keyDesignation, key, block))
                throw new SmartCardException(string.Format("Mifare authentication of sector {0} failed", sector));
            return sector;
        }

        /// <summary>
        /// Sectors 0-31 hold 4 blocks, sectors 32-39 (4K) hold 16; the last block of each is the trailer.
        /// </summary>
        private static int DataBlockToBlock(int dataBlock)
        {
            if (dataBlock < 32 * 3)
                return (dataBlock / 3) * 4 + (dataBlock % 3);
            int rest = dataBlock - (32 * 3);
            return 128 + (rest / 15) * 16 + (rest % 15);
        }

        private static int SectorOf(int block)
        {
            return block < 128 ? block / 4 : 32 + ((block - 128) / 16);
        }

        private static uint StatusWord(byte[] response)
        {
            if (response == null || response.Length < 2)
                return 0;
            return (uint)((response[response.Length - 2] << 8) | response[response.Length - 1]);
        }
    }
}
