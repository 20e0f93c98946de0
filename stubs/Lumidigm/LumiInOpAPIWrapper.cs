// Stand-in for the Lumidigm InOp API wrapper: templates are ANSI 378 minutiae records, compared by minutiae position.
using System;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public static class LumiInOpAPIWrapper
    {
        /// <summary>
        /// The ANSI 378 template of a sample: a minutiae record is taken as it is; a raw image
        /// can't be read without the vendor's extractor.
        /// </summary>
        public static byte[] GetAnsiTemplate(byte[] sample)
        {
            if (sample == null || sample.Length < 30 || sample[0] != 'F' || sample[1] != 'M' || sample[2] != 'R')
                throw new ArgumentException("The sample is not an ANSI 378 minutiae record.");
            return sample;
        }

        /// <summary>
        /// Score 0-50000: the share of minutiae of the first views that have a partner at the
        /// same place (8 pixels) in the other record.
        /// </summary>
        public static uint MatchAnsiTemplates(byte[] template1, byte[] template2)
        {
            var a = Minutiae(GetAnsiTemplate(template1));
            var b = Minutiae(GetAnsiTemplate(template2));
            if (a.Length == 0 || b.Length == 0)
                return 0;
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
            return (uint)(50000L * matched / Math.Max(a.Length, b.Length));
        }

        private static int[][] Minutiae(byte[] record)
        {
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
