using System;
using System.Linq;
using System.Text;
using TorriBex.SmartCard.Reader;

namespace TorriBexSmartCard.Tests
{
    /// <summary>
    /// Test helper: a card in a reader, answering each command APDU through a function.
    /// </summary>
    class FakeCardTests : IReader
    {
        readonly Func<byte[], byte[]> answer;

        public FakeCardTests(Func<byte[], byte[]> answer) { this.answer = answer; }

        public bool IsOpen { get { return true; } }
        public string Name { get; set; }
        public void Open() { }
        public void Close() { }
        public bool CardPresent() { return true; }
        public byte[] ExchangeAPDU(byte[] command) { return answer(command); }
        public byte[] PowerOnCard() { return new byte[] { 0x3B }; }
        public void PowerOffCard() { }
        public void Dispose() { }

        public static byte[] Hex(string hex)
        {
            hex = hex.Replace(" ", "");
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        }

        public static byte[] Ascii(string text) { return Encoding.ASCII.GetBytes(text); }

        public static byte[] Concat(params byte[][] parts) { return parts.SelectMany(p => p).ToArray(); }
    }
}
