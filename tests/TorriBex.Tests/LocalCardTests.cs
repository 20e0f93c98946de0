using System;
using System.Linq;
using TorriBex.Data;
using TorriBex.SmartCard.Local;
using TorriBex.SmartCard.Reader;
using Xunit;

namespace TorriBex.Tests
{
    /// <summary>
    /// Test helper: a Mifare Classic 1K card on a contactless reader, answering the reader's FF
    /// pseudo-APDUs (load key, authenticate, read, update, get UID) from 64 blocks in memory.
    /// </summary>
    internal class FakeMifareReader : IReader
    {
        public readonly byte[] Memory = new byte[64 * 16];
        private static readonly byte[] Uid = { 0x04, 0xA1, 0xB2, 0xC3 };
        private static readonly byte[] SectorKey = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
        private byte[] loadedKey;
        private int authenticatedSector = -1;

        public bool IsOpen { get { return true; } }
        public string Name { get; set; }
        public void Open() { }
        public void Close() { }
        public bool CardPresent() { return true; }
        // PC/SC contactless ATR; bytes 13-14 (00 01) name a Mifare 1K.
        public byte[] PowerOnCard() { authenticatedSector = -1; return new byte[] { 0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0, 0, 0x03, 0x06, 0x03, 0x00, 0x01, 0, 0, 0, 0, 0x6A }; }
        public void PowerOffCard() { authenticatedSector = -1; }
        public void Dispose() { }

        public byte[] ExchangeAPDU(byte[] apdu)
        {
            int block = (apdu[2] << 8) | apdu[3];
            switch (apdu[1])
            {
                case 0x82:
                    loadedKey = apdu.Skip(5).Take(6).ToArray();
                    return Ok();
                case 0x86:
                    block = (apdu[6] << 8) | apdu[7];
                    if (!loadedKey.SequenceEqual(SectorKey))
                        return new byte[] { 0x63, 0x00 };
                    authenticatedSector = block / 4;
                    return Ok();
                case 0xB0:
                    return block / 4 == authenticatedSector ? Memory.Skip(block * 16).Take(16).Concat(Ok()).ToArray() : new byte[] { 0x69, 0x82 };
                case 0xD6:
                    if (block / 4 != authenticatedSector || block % 4 == 3 || block == 0)
                        return new byte[] { 0x69, 0x82 };
                    Array.Copy(apdu, 5, Memory, block * 16, 16);
                    return Ok();
                case 0xCA:
                    return Uid.Concat(Ok()).ToArray();
            }
            return new byte[] { 0x6D, 0x00 };
        }

        private static byte[] Ok() { return new byte[] { 0x90, 0x00 }; }
    }

    public class LocalCardTests
    {
        [Fact]
        public void UserWrittenToAMifareCardIsReadBack()
        {
            var reader = new FakeMifareReader();
            var user = new User { Id = Guid.NewGuid(), FirstName = "Ada", LastName = "Byron", PanelUserID = "1815", PIN = "4321" };
            var card = new LocalCard();
            string written;

            card.WriteCardLocal(reader, null, user, null, new DateTime(2024, 3, 1), new DateTime(2029, 2, 28), "SITE1", 0x05, out written);
            ReadCardLocalResults read = card.ReadCardLocal(reader, null);

            Assert.Equal("04A1B2C3", written);
            Assert.Equal(written, read.SerialNumber);
            Assert.Equal(new[] { user.Id.ToString(), "Ada", "Byron", "1815", "4321" },
                         new[] { read.User.Id.ToString(), read.User.FirstName, read.User.LastName, read.User.PanelUserID, read.User.PIN });
            Assert.Equal(new DateTime(2024, 3, 1), read.IssueDate);
            Assert.Equal(new DateTime(2029, 2, 28), read.ExpirationDate);
            Assert.Equal(0x05, read.SecurityFlags);
            Assert.Equal(0xFF, read.DuressTemplateIndex);
            // Block 3 is the sector trailer: the card image skips it.
            Assert.Equal(new byte[16], reader.Memory.Skip(48).Take(16).ToArray());
        }
    }
}
