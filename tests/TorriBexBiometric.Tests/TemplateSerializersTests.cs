using System.IO;
using System.Linq;
using TorriBex.Biometric;
using TorriBex.Biometric.ISO19794_2;
using TorriBex.Biometric.PIV;
using TorriBex.Biometric.Templates;
using Xunit;

namespace TorriBexBiometric.Tests
{
    public class TemplateSerializersTests
    {
        static T Fill<T>(T template, PrintView view, PrintMinutia minutia) where T : PrintSetTemplate
        {
            template.Version = new byte[] { 0x20, 0x32, 0x30, 0x00 };
            template.CaptureEquipment = 0x0123;
            template.SizeX = 500;
            template.SizeY = 600;
            template.ResolutionX = 197;
            template.ResolutionY = 197;
            view.Position = (int)FingerNumber.RightIndex;
            view.IdNumber = 2;
            view.CaptureType = 1;
            view.Quality = 80;
            minutia.Type = MinutiaType.Bifurcation;
            minutia.LocationX = 300;
            minutia.LocationY = 260;
            minutia.Angle = 90;
            minutia.Quality = 55;
            view.Add(minutia);
            template.Add(view);
            return template;
        }

        static PrintSetTemplate RoundTrip(PrintSetTemplate template, out byte[] bytes)
        {
            var output = new MemoryStream();
            TemplateSerializers.Serialize(template, output);
            bytes = output.ToArray();
            return TemplateSerializers.Deserialize(new MemoryStream(bytes));
        }

        static void AssertSame(PrintSetTemplate expected, PrintSetTemplate actual)
        {
            Assert.Equal(expected.Format, actual.Format);
            Assert.Equal(expected.Version, actual.Version);
            Assert.Equal(new object[] { expected.CaptureEquipment, expected.SizeX, expected.SizeY, expected.ResolutionX, expected.ResolutionY },
                         new object[] { actual.CaptureEquipment, actual.SizeX, actual.SizeY, actual.ResolutionX, actual.ResolutionY });
            var view = actual.Single();
            Assert.Equal(new[] { 2, 2, 1, 80 }, new[] { view.Position, view.IdNumber, view.CaptureType, view.Quality });
            var minutia = view.Single();
            Assert.Equal(MinutiaType.Bifurcation, minutia.Type);
            Assert.Equal(new[] { 300, 260, 55 }, new[] { minutia.LocationX, minutia.LocationY, minutia.Quality });
            Assert.Equal(90.0, minutia.Angle);
        }

        [Fact]
        public void IsoTemplateRoundTripsInBigEndianOrder()
        {
            var template = Fill(new ISOTemplate { Format = new byte[] { 0x46, 0x4D, 0x52, 0x00 } }, new ISOPrintView(), new ISOPrintMinutia());
            byte[] bytes;
            var read = RoundTrip(template, out bytes);

            Assert.IsType<ISOTemplate>(read);
            AssertSame(template, read);
            // 24 header bytes + 6 per view + 6 per minutia, stored most significant byte first.
            Assert.Equal(36, bytes.Length);
            Assert.Equal(new byte[] { 0, 0, 0, 36 }, bytes.Skip(8).Take(4).ToArray());
            // X 300 with the bifurcation type in the top two bits.
            Assert.Equal(new byte[] { 0x81, 0x2C, 0x01, 0x04 }, bytes.Skip(28).Take(4).ToArray());
        }

        [Fact]
        public void MergedTemplateHoldsBothViewsAndNoMoreBytesThanItsLength()
        {
            byte[] bytes;
            RoundTrip(Fill(new ISOTemplate { Format = new byte[] { 0x46, 0x4D, 0x52, 0x00 } }, new ISOPrintView(), new ISOPrintMinutia()), out bytes);

            var merged = TemplateUtility.Merge(bytes, bytes);

            Assert.Equal(48, merged.Length);
            Assert.Equal(new byte[] { 0, 0, 0, 48 }, merged.Skip(8).Take(4).ToArray());
            Assert.Equal(2, TemplateSerializers.Deserialize(new MemoryStream(merged)).Count());
        }

        [Fact]
        public void TwoIsoTemplatesConvertedToPivGiveOneMergedPivTemplate()
        {
            byte[] bytes;
            RoundTrip(Fill(new ISOTemplate { Format = new byte[] { 0x46, 0x4D, 0x52, 0x00 } }, new ISOPrintView(), new ISOPrintMinutia()), out bytes);

            var converted = TemplateSerializers.Deserialize(new MemoryStream(TemplateUtility.ConvertToPiv(bytes, bytes)));

            Assert.IsType<PiVTemplate>(converted);
            Assert.Equal(2, converted.Count());
        }

        [Fact]
        public void PivTemplateRoundTripsAndIsDetectedAsPiv()
        {
            var template = Fill(new PiVTemplate { Format = new byte[] { 0x46, 0x4D, 0x52, 0x00 }, CBEFFProductIdOwner = new byte[] { 0, 0x33 }, CBEFFProductIdType = new byte[] { 0, 0x11 } },
                                new PivPrintView(), new PivPrintMinutia());
            byte[] bytes;
            var read = RoundTrip(template, out bytes);

            var piv = Assert.IsType<PiVTemplate>(read);
            AssertSame(template, piv);
            Assert.Equal(new byte[] { 0, 0x33 }, piv.CBEFFProductIdOwner);
            Assert.Equal(new byte[] { 0, 0x11 }, piv.CBEFFProductIdType);
            Assert.Equal(38, bytes.Length);
        }
    }
}
