// Stand-in for the SecuGen FDx SDK matcher: templates are ANSI 378 minutiae records, compared by minutiae position.
using System;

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

        private SGFPMTemplateFormat _format = SGFPMTemplateFormat.SG400;

        public int InitEx(int width, int height, int dpi)
        {
            return width > 0 && height > 0 && dpi > 0 ? (int)SGFPMError.ERROR_NONE : (int)SGFPMError.ERROR_INVALID_PARAM;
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
        /// Copies a minutiae record given as the sample into template; a raw image can't be read
        /// without the vendor's extractor and fails.
        /// </summary>
        public int CreateTemplate(byte[] sample, byte[] template)
        {
            if (_format != SGFPMTemplateFormat.ANSI378)
                return (int)SGFPMError.ERROR_INVALID_TEMPLATE_TYPE;
            if (sample == null || sample.Length < 26 || sample[0] != 'F' || sample[1] != 'M' || sample[2] != 'R' || sample.Length > template.Length)
                return (int)SGFPMError.ERROR_FUNCTION_FAILED;
            Array.Copy(sample, template, sample.Length);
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
