// Stand-in for the SecuGen FDx SDK matcher: CreateTemplate makes an ANSI 378 record of the ridge endings and bifurcations of the thinned image; records are compared by minutiae position.
using System;
using System.Collections.Generic;

namespace SecuGen.FDxSDKPro.Windows
{
    public enum SGFPMError
    {
        ERROR_NONE = 0,
        ERROR_INVALID_PARAM = 3,
        ERROR_FUNCTION_FAILED = 2,
        ERROR_INVALID_TEMPLATE_TYPE = 59,
        ERROR_DEVICE_NOT_FOUND = 55,
        ERROR_WRONG_IMAGE = 57,
    }

    public enum SGFPMTemplateFormat
    {
        SG400 = 0x0200,
        ANSI378 = 0x0100,
    }

    public partial class SGFingerPrintManager
    {
        private const int MaxTemplateSize = 400 + 6 * 255;

        private const int MaxMinutiae = 60;

        private SGFPMTemplateFormat _format = SGFPMTemplateFormat.SG400;

        private int _width, _height;

        public int InitEx(int width, int height, int dpi)
        {
            if (width <= 0 || height <= 0 || dpi <= 0)
                return (int)SGFPMError.ERROR_INVALID_PARAM;
            _width = width;
            _height = height;
            return (int)SGFPMError.ERROR_NONE;
        }

        public int SetTemplateFormat(SGFPMTemplateFormat format)
        {
            _format = format;
            return (int)SGFPMError.ERROR_NONE;
        }

        public int GetMaxTemplateSize(ref int size)
        {
            size = MaxTemplateSize;
            return (int)SGFPMError.ERROR_NONE;
        }

        /// <summary>
        /// The sample is the raw image (one byte a pixel, InitEx's width and height): dark pixels are
        /// ridges, thinned (Zhang-Suen); each ridge pixel with one or three neighbouring branches is
        /// a minutia.
        /// </summary>
        public int CreateTemplate(byte[] sample, byte[] template)
        {
            if (_format != SGFPMTemplateFormat.ANSI378)
                return (int)SGFPMError.ERROR_INVALID_TEMPLATE_TYPE;
            int w = _width, h = _height;
            if (sample == null || w == 0 || sample.Length != w * h)
                return (int)SGFPMError.ERROR_WRONG_IMAGE;
            int[] dx = { 0, 1, 1, 1, 0, -1, -1, -1 }, dy = { -1, -1, 0, 1, 1, 1, 0, -1 };
            var ridge = new bool[w * h];
            for (int k = 0; k < ridge.Length; k++)
                ridge[k] = sample[k] < 128;
            bool changed;
            do
            {
                changed = false;
                for (int pass = 0; pass < 2; pass++)
                {
                    var remove = new List<int>();
                    for (int y = 1; y < h - 1; y++)
                        for (int x = 1; x < w - 1; x++)
                        {
                            if (!ridge[y * w + x])
                                continue;
                            var v = new bool[8];
                            int count = 0, transitions = 0;
                            for (int k = 0; k < 8; k++)
                                if (v[k] = ridge[(y + dy[k]) * w + x + dx[k]])
                                    count++;
                            for (int k = 0; k < 8; k++)
                                if (!v[k] && v[(k + 1) % 8])
                                    transitions++;
                            if (count < 2 || count > 6 || transitions != 1)
                                continue;
                            if (pass == 0 ? (v[0] && v[2] && v[4]) || (v[2] && v[4] && v[6]) : (v[0] && v[2] && v[6]) || (v[0] && v[4] && v[6]))
                                continue;
                            remove.Add(y * w + x);
                        }
                    foreach (int k in remove)
                        ridge[k] = false;
                    changed |= remove.Count > 0;
                }
            } while (changed);
            var minutiae = new List<byte>();
            int n = 0;
            for (int y = 8; y < h - 8 && n < MaxMinutiae; y++)
                for (int x = 8; x < w - 8 && n < MaxMinutiae; x++)
                {
                    if (!ridge[y * w + x])
                        continue;
                    int crossings = 0, last = 0;
                    for (int k = 0; k < 8; k++)
                    {
                        bool a = ridge[(y + dy[k]) * w + x + dx[k]];
                        if (a != ridge[(y + dy[(k + 1) % 8]) * w + x + dx[(k + 1) % 8]])
                            crossings++;
                        if (a)
                            last = k;
                    }
                    crossings /= 2;
                    if (crossings != 1 && crossings != 3)
                        continue;
                    int type = crossings == 1 ? 1 : 2, angle = crossings == 1 ? (last + 4) % 8 * 45 : 0;
                    minutiae.AddRange(new[] { (byte)(type << 6 | x >> 8), (byte)x, (byte)(y >> 8), (byte)y, (byte)(angle / 2), (byte)60 });
                    n++;
                }
            int length = 30 + minutiae.Count + 2;
            if (length > template.Length)
                return (int)SGFPMError.ERROR_FUNCTION_FAILED;
            Array.Clear(template, 0, template.Length);
            Array.Copy(new byte[] { (byte)'F', (byte)'M', (byte)'R', 0, (byte)' ', (byte)'2', (byte)'0', 0, (byte)(length >> 8), (byte)length }, template, 10);
            template[16] = (byte)(w >> 8); template[17] = (byte)w; template[18] = (byte)(h >> 8); template[19] = (byte)h;
            template[21] = 197; template[23] = 197;
            template[24] = 1; template[28] = 60; template[29] = (byte)n;
            minutiae.CopyTo(template, 30);
            return (int)SGFPMError.ERROR_NONE;
        }

        /// <summary>
        /// Score 0-199: the share of minutiae of the first view of each record that have a partner
        /// at the same place (8 pixels) in the other.
        /// </summary>
        public int GetAnsiMatchingScore(byte[] template1, int index1, byte[] template2, int index2, ref int score)
        {
            var a = Minutiae(template1);
            var b = Minutiae(template2);
            if (a == null || b == null)
                return (int)SGFPMError.ERROR_INVALID_PARAM;
            int matched = 0;
            foreach (var m in a)
            {
                foreach (var n in b)
                {
                    if (Math.Abs(m[0] - n[0]) <= 8 && Math.Abs(m[1] - n[1]) <= 8)
                    {
                        matched++;
                        break;
                    }
                }
            }
            score = a.Length == 0 || b.Length == 0 ? 0 : 199 * matched / Math.Max(a.Length, b.Length);
            return (int)SGFPMError.ERROR_NONE;
        }

        private static int[][] Minutiae(byte[] record)
        {
            if (record == null || record.Length < 30 || record[0] != 'F' || record[1] != 'M' || record[2] != 'R')
                return null;
            int pos = (record[8] == 0 && record[9] == 0) ? 30 : 26;
            int count = record[pos + 3];
            pos += 4;
            var result = new int[Math.Max(0, Math.Min(count, (record.Length - pos) / 6))][];
            for (int i = 0; i < result.Length; i++, pos += 6)
                result[i] = new[] { ((record[pos] & 0x3F) << 8) | record[pos + 1], ((record[pos + 2] & 0x3F) << 8) | record[pos + 3] };
            return result;
        }
    }
}
