using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TorriBex.NIST;
using TorriBex.NIST.Record;
using TorriBex.Wiegand;
using Xunit;

namespace TorriBex.Tests
{
    public class WiegandTests
    {
        private class RunBit : IWiegandRunBit
        {
            public int Index { get; set; }
        }

        private class Section : IWiegandSection
        {
            public SectionType SectionType { get; set; }
            public int ProcessingOrder { get; set; }
            public WiegandEncoding Encoding { get; set; }
            public int Length { get; set; }
            public int StartIndex { get; set; }
            public ParityBitType BitType { get; set; }
            public IList<IWiegandRunBit> RunBits { get; set; }
            public DigitOrder DigitOrder { get; set; }
            public BitOrder BitOrder { get; set; }
            public WiegandAlgorithms Algorithm { get; set; }
            public byte[] Value { get; set; }
            public string ValueSource { get; set; }
        }

        private class Template : IWiegandTemplate
        {
            public int Length { get; set; }
            public int PulseInterval { get; set; }
            public int PulseWidth { get; set; }
            public string Name { get; set; }
            public IList<IWiegandSection> Section { get; set; }
            public Guid Id { get; set; }
        }

        private static Section Parity(int index, ParityBitType type, int from, int to)
        {
            return new Section
            {
                SectionType = SectionType.Parity, StartIndex = index, BitType = type, ProcessingOrder = 2,
                RunBits = Enumerable.Range(from, to - from + 1).Select(i => (IWiegandRunBit)new RunBit { Index = i }).ToList(),
            };
        }

        private static Section Field(string source, int start, int length)
        {
            return new Section { SectionType = SectionType.Field, ValueSource = source, StartIndex = start, Length = length, Encoding = WiegandEncoding.Binary, ProcessingOrder = 1 };
        }

        // The 26-bit H10301 format: even parity over bits 1-12, facility 1-8, card 9-24, odd parity over 13-24.
        private static readonly Template H10301 = new Template
        {
            Name = "H10301", Length = 26,
            Section = new List<IWiegandSection>
            {
                Parity(0, ParityBitType.Even, 1, 12), Parity(25, ParityBitType.Odd, 13, 24),
                Field(WiegandValueSource.FacilityCode, 1, 8), Field(WiegandValueSource.UserId, 9, 16),
            },
        };

        private static BitSet Encode(ulong facility, ulong card)
        {
            var encoder = new WiegandEncoder();
            encoder.Encode(facility, 1, 8);
            encoder.Encode(card, 9, 16);
            int even = 0, odd = 1;
            for (int i = 1; i <= 12; i++) even ^= encoder[i];
            for (int i = 13; i <= 24; i++) odd ^= encoder[i];
            encoder[0] = even;
            encoder[25] = odd;
            return new BitSet(encoder.Buffer);
        }

        [Fact]
        public void H10301CredentialDecodesBackToItsFieldsWhenBothParitiesHold()
        {
            var fields = new WiegandDecoder(H10301).Decode(Encode(123, 45678), 26).ToDictionary(f => f.Name, f => f.ValueAsNumber());

            Assert.Equal(123, fields[WiegandValueSource.FacilityCode]);
            Assert.Equal(45678, fields[WiegandValueSource.UserId]);
        }

        [Fact]
        public void FlippedBitFailsTheParityCheck()
        {
            BitSet bits = Encode(123, 45678);
            bits[20] = bits[20] ? 0 : 1;

            Assert.Throws<WiegandDecoderException>(() => new WiegandDecoder(H10301).Decode(bits, 26).ToList());
        }
    }

    public class NistTests
    {
        private static readonly Encoding Ascii = Encoding.ASCII;

        private static byte[] Type10(byte[] image)
        {
            // 10.001 holds the record length, itself part of the record.
            string fields = "\x1D" + "10.002:02\x1D" + "10.003:FACE\x1D" + "10.020:F\x1D" + "10.999:";
            int length = 0, previous;
            do
            {
                previous = length;
                length = "10.001:".Length + length.ToString().Length + fields.Length + image.Length + 1;
            } while (length != previous);
            return Ascii.GetBytes("10.001:" + length + fields).Concat(image).Concat(new byte[] { 0x1C }).ToArray();
        }

        private static byte[] Type4(byte[] image)
        {
            int length = 18 + image.Length;
            var header = new byte[] { (byte)(length >> 24), (byte)(length >> 16), (byte)(length >> 8), (byte)length, 1, 0, 2, 255, 255, 255, 255, 255, 0, 0x01, 0x90, 0x01, 0xA0, 0 };
            return header.Concat(image).ToArray();
        }

        [Fact]
        public void FileWithTransactionFingerprintAndFaceRecordsIsRead()
        {
            byte[] print = Enumerable.Range(0, 300).Select(i => (byte)i).ToArray();
            byte[] face = new byte[] { 0xFF, 0xD8, 0x1C, 0x1D, 0xFF, 0xD9 };
            byte[] type1 = Ascii.GetBytes("1.001:80\x1D" + "1.002:0400\x1D" + "1.003:1\x1F" + "2\x1E" + "4\x1F" + "01\x1E" + "10\x1F" + "02\x1D" + "1.004:CAR\x1D" + "1.005:20240102\x1C");
            var file = Path.GetTempFileName();
            try
            {
                File.WriteAllBytes(file, type1.Concat(Type4(print)).Concat(Type10(face)).ToArray());
                var nist = new NistData();

                nist.Read(file);

                Assert.Equal(new[] { 1, 4, 10 }, nist.Records.Select(r => r.TYPE));
                var transaction = (Type1Record)nist.Records[0];
                Assert.Equal(new[] { "0400", "CAR", "20240102" }, new[] { transaction.VER, transaction.TOT, transaction.DAT });
                var fingerprint = (Type4Record)nist.Records[1];
                Assert.Equal(new object[] { 1, 2, 400, 416 }, new object[] { fingerprint.IDC, (int)fingerprint.FGP[0], fingerprint.HLL[0] << 8 | fingerprint.HLL[1], fingerprint.VLL[0] << 8 | fingerprint.VLL[1] });
                Assert.Equal(print, fingerprint.DATA);
                var photo = (Type10Record)nist.Records[2];
                Assert.Equal(new object[] { 2, "FACE", "F" }, new object[] { photo.IDC, photo.IMT, photo.POS });
                Assert.Equal(face, photo.DATA);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void Base64TextFieldWithItsCharsetIdIsDecoded()
        {
            // STX '=' charset id '=' Base64 text ETX; charset 004 is UTF-8.
            byte[] field = Ascii.GetBytes("\x02=004=" + Convert.ToBase64String(Encoding.UTF8.GetBytes("Zo\u00eb Ng")) + "\x03");

            Assert.Equal("Zo\u00eb Ng", NistUtility.GetStringValue(field, 0, field.Length, Ascii));
        }
    }
}
