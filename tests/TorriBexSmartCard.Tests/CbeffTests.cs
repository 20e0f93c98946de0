using System.Linq;
using TorriBex.SmartCard.Parser.CBEFF;
using Xunit;
using static TorriBexSmartCard.Tests.FakeCardTests;

namespace TorriBexSmartCard.Tests
{
    public class CbeffTests
    {
        // Face image block: 14-byte header with one image, 32-byte image information, the image.
        internal static byte[] FaceBlock(byte[] image)
        {
            return Concat(Ascii("FAC\0"), Ascii("010\0"), new byte[] { 0, 0, 0, (byte)(46 + image.Length), 0, 1 },
                          new byte[] { 0, 0, 0, (byte)image.Length, 0, 0 }, new byte[6 + 2 + 3 + 3],
                          new byte[] { 1, 1, 0x01, 0xE0, 0x02, 0x80, 1, 2, 0, 0, 0, 0 }, image);
        }

        // Patron header: version 3, security 0x0D, BDB and signature lengths, format 0x0501.
        internal static byte[] Header(byte[] face, byte[] signature)
        {
            return Concat(new byte[] { 0x03, 0x0D, 0, 0, 0, (byte)face.Length, 0, (byte)signature.Length, 0x00, 0x1B, 0x05, 0x01 },
                          new byte[8 + 16], new byte[] { 0, 0, 2, 1, 0x80 }, Ascii("Test Creator\0\0\0\0\0\0"), new byte[25], new byte[4]);
        }

        [Fact]
        public void FacialImageCbeffGivesHeaderImageAndSignature()
        {
            byte[] image = { 0xFF, 0xD8, 0x01, 0x02, 0xFF, 0xD9 };
            byte[] signature = { 0x30, 0x03, 0x02, 0x01, 0x05 };
            byte[] face = FaceBlock(image);
            byte[] header = Header(face, signature);

            CBEFF cbeff = CBEFFParser.Parse(Concat(header, face, signature));

            Assert.Equal(FormatType.FACE_IMAGE, cbeff.Header.BDBFormatType);
            Assert.Equal((uint)face.Length, cbeff.Header.BDBLength);
            Assert.Equal(new byte[] { 0x00, 0x1B }, cbeff.Header.BDBFormatOwner);
            Assert.Equal(0x80, cbeff.Header.BiometricDataQuality);
            Assert.Equal(1, cbeff.FaceImageHeader.NumberOfImages);
            var photo = cbeff.FaceImages.Single();
            Assert.Equal(ImageDataType.Jpeg2000, photo.ImageDataType);
            Assert.Equal(new[] { 480, 640 }, new int[] { photo.Width, photo.Height });
            Assert.Equal(image, photo.Image);
            Assert.Equal(signature, cbeff.Signature);
            Assert.Equal(header.Length + face.Length + signature.Length, cbeff.Size);
        }
    }
}
