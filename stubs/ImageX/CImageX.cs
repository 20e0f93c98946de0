// Stand-in for the COM image converter "ImageX.CImageX.1": Load a file, SaveToMemory in another format.
// It converts what System.Drawing can decode; it has no JPEG2000 decoder, so a JPEG2000 file fails in SaveToMemory.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;

namespace ImageX
{
    [ProgId("ImageX.CImageX.1")]
    public class CImageX
    {
        byte[] m_bData;

        public void Load(string fileName)
        {
            m_bData = File.ReadAllBytes(fileName);
        }

        public byte[] SaveToMemory(string format)
        {
            if (m_bData == null) throw new InvalidOperationException("no image loaded");
            ImageFormat fmt;
            switch (format.ToUpperInvariant())
            {
                case "JPG": case "JPEG": fmt = ImageFormat.Jpeg; break;
                case "PNG": fmt = ImageFormat.Png; break;
                case "BMP": fmt = ImageFormat.Bmp; break;
                default: throw new ArgumentException("unsupported format: " + format);
            }
            using (var src = new MemoryStream(m_bData))
            using (var img = Image.FromStream(src))
            using (var dst = new MemoryStream())
            {
                img.Save(dst, fmt);
                return dst.ToArray();
            }
        }
    }
}
