/*
 * Drives a SIM-style card through an IReader with class-A0 APDUs: it selects a file, reads and
 * writes that file's binary content in chunks, and verifies, unblocks or changes a CHV. Every
 * command checks the last two response bytes and accepts only 90 or 9F as the first status byte,
 * throwing otherwise. The offset-based read and write calls act on whatever file was last
 * selected, so SelectFile must come first, as GetIccId does.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using TorriBex.SmartCard;
using TorriBex.SmartCard.Reader;



namespace TorriBex.SmartCard.ContactlessCard

{
    public class RefugeeCard
    {
        /// <summary>
        /// Selects file 2FE2, reads its first 10 bytes and decodes them as nibble-swapped digits:
        /// the low nibble comes first, then the high one, and the first F nibble ends the string.
        /// For example, byte 0x98 gives "89", and 0xF1 gives "1" and stops.
        /// </summary>
        public string GetIccId(IReader reader)
        {
            string iccid = string.Empty;
            SelectFile(reader, new byte[] { 0x2F, 0xE2 });
            byte[] buf = ReadData(reader, 0, 10);
            for(int i = 0; i< 10; i++)
            {
                if((buf[i] & 0x0F) == 0x0F)
                {
                    break;
                }
                iccid += (buf[i] & 0x0F).ToString();
                if((buf[i] >> 4 & 0x0F) == 0x0F)
                {
                    break;
                }
                iccid += (buf[i] >> 4 & 0x0F).ToString();
            }
            return iccid;
        }

        /// <summary>
        /// Sends SELECT with Lc set to the ID length. A 9F status means the card holds more bytes,
        /// and the last response byte gives their count, so GET RESPONSE (C0) is repeated with that
        /// count until 90 comes back. The payload of every reply, minus its two status bytes, is
        /// appended to the result.
        /// </summary>
        public byte[] SelectFile(IReader reader, byte[] fileId)
        {
            List<byte> result = new List<byte>();
            List<byte> selCmd = new List<byte>();
            selCmd.AddRange(new byte[] { 0xA0, 0xA4, 0x00, 0x00 });
            selCmd.Add((byte)fileId.Length);
            selCmd.AddRange(fileId);

            // Select
            var response = reader.ExchangeAPDU(selCmd.ToArray());
            if(response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
            {
                throw new Exception();
            }
            result.AddRange(response.Take(response.Length - 2));

            // Get Response
            while (response[response.Length - 2] == 0x9F)
            {
                response = reader.ExchangeAPDU(new byte[] { 0xA0, 0xC0, 0x00, 0x00, response[response.Length - 1] });
                if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
                {
                    throw new Exception();
                }
                result.AddRange(response.Take(response.Length - 2));
            }

            return result.ToArray();
        }

        /// <summary>
        /// Reads in READ BINARY chunks of at most 254 bytes, with the offset split into P1 (high
        /// byte) and P2 (low byte). For example, offset 0 and length 300 give a read of 254 bytes
        /// at 0 and then 46 bytes at 254. Status bytes are stripped, so the result is the
        /// concatenated data.
        /// </summary>
        public byte[] ReadData(IReader reader, ushort offset, ushort length)
        {
            List<byte> result = new List<byte>();
            ushort alreadyRead = 0;
            while (alreadyRead < length)
            {
                ushort ofs = (ushort)(offset + alreadyRead);
                byte len = (length - alreadyRead) > 0xFE ? (byte)0xFE : (byte)(length - alreadyRead);

                var response = reader.ExchangeAPDU(new byte[] { 0xA0, 0xB0, (byte)((ofs >> 8) & 0xFF), (byte)(ofs & 0xFF), len });
                if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
                {
                    throw new Exception();
                }
                result.AddRange(response.Take(response.Length - 2));

                alreadyRead += len;
            }

            return result.ToArray();
        }

        /// <summary>
        /// Writes data[dataOffset .. dataOffset+length) starting at offset, in UPDATE BINARY chunks
        /// of at most 254 bytes, split the same way as in ReadData. A failure throws after earlier
        /// chunks have already been written.
        /// </summary>
        public void WriteData(IReader reader, ushort offset, byte[] data, ushort dataOffset, ushort length)
        {
            List<byte> cmd = new List<byte>();
            ushort alreadyWritten = 0;
            while (alreadyWritten < length)
            {
                ushort ofs = (ushort)(offset + alreadyWritten);
                byte len = (length - alreadyWritten) > 0xFE ? (byte)0xFE : (byte)(length - alreadyWritten);
                byte[] writeData = new byte[len];
                Array.Copy(data, dataOffset + alreadyWritten, writeData, 0, len);

                cmd.Clear();
                cmd.AddRange(new byte[] { 0xA0, 0xD6, (byte)((ofs >> 8) & 0xFF), (byte)(ofs & 0xFF), len });
                cmd.AddRange(writeData);
                var response = reader.ExchangeAPDU(cmd.ToArray());
                if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
                {
                    throw new Exception();
                }

                alreadyWritten += len;

            }
        }


        /// <summary>
        /// The header declares 8 data bytes, so key is expected to be 8 bytes long; P2 is then
        /// replaced by keynum to choose which CHV is checked. A failure raises PinException rather
        /// than a plain Exception.
        /// </summary>
        public void Verify(IReader reader, int keynum, byte[] key)
        {
            List<byte> cmd = new List<byte>();
            cmd.AddRange(new byte[] { 0xA0, 0x20, 0x00, 0x00, 0x08 });
            cmd[3] = (byte)keynum;
            cmd.AddRange(key);
            var response = reader.ExchangeAPDU(cmd.ToArray());
            if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
            {
                throw new PinException();
            }
        }

        /// <summary>
        /// Sends the PUK followed by the new PIN, 16 bytes in all per the header's Lc, with keynum
        /// in P2.
        /// </summary>
        public void UnblockCHV(IReader reader, int keynum, byte[] puk, byte[] pin)
        {
            List<byte> cmd = new List<byte>();
            cmd.AddRange(new byte[] { 0xA0, 0x2C, 0x00, 0x00, 0x10 });
            cmd[3] = (byte)keynum;
            cmd.AddRange(puk);
            cmd.AddRange(pin);
            var response = reader.ExchangeAPDU(cmd.ToArray());
            if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
            {
                throw new Exception();
            }
        }

        /// <summary>
        /// Sends the old CHV and then the new one, 16 bytes in all, with keynum in P2.
        /// </summary>
        public void ChangeCHV(IReader reader, int keynum, byte[] oldCHV, byte[] newCHV)
        {
            List<byte> cmd = new List<byte>();
            cmd.AddRange(new byte[] { 0xA0, 0x24, 0x00, 0x00, 0x10 });
            cmd[3] = (byte)keynum;
            cmd.AddRange(oldCHV);
            cmd.AddRange(newCHV);
            var response = reader.ExchangeAPDU(cmd.ToArray());
            if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x9F))
            {
                throw new Exception();
            }
        }
    }

}
