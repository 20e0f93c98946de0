using System;
using System.Collections.Generic;
using Evsator.Identity;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Matcher used with the AuthenTec scanner: its templates are ABS BIRs holding a minutiae
    /// record. The score (0-100) grows with the share of minutiae that line up after the best
    /// rotation and shift.
    /// </summary>
    internal class AuthenTecVerificationController : BaseVerificationController
    {
        private const int DistanceTolerance = 12;
        private const int AngleTolerance = 20;

        public AuthenTecVerificationController(IApplicationFramework framework) : base(framework) { }

        public override string Matcher
        {
            get { return "AuthenTec"; }
        }

        public override int DefaultThreshold
        {
            get { return (int)IdentixNecVerificationController.DefaultMatchThreshold; }
        }

        protected override float PerformAuthentication(ICollection<byte[]> cbeffs, byte[] fingerprint)
        {
            var probe = ReadMinutiae(GetFmrs(new[] { fingerprint }, false, false)[0]);
            float score = 0;
            foreach (var fmr in GetFmrs(cbeffs, false, true))
                score = Math.Max(score, Compare(probe, ReadMinutiae(fmr)));
            return score;
        }

        /// <summary>
        /// The minutiae (x, y, angle in degrees) of every view of an ANSI INCITS 378 record.
        /// </summary>
        private static List<int[]> ReadMinutiae(byte[] record)
        {
            if (record == null || record.Length < 26 || record[0] != 'F' || record[1] != 'M' || record[2] != 'R' || record[3] != 0)
                throw new ArgumentException("The fingerprint is not a minutiae record.");
            int pos = (record[8] == 0 && record[9] == 0) ? 30 : 26;
            int views = record[pos - 2];
            var minutiae = new List<int[]>();
            for (int v = 0; v < views && pos + 4 <= record.Length; v++)
            {
                int count = record[pos + 3];
                pos += 4;
                for (int i = 0; i < count && pos + 6 <= record.Length; i++, pos += 6)
                    minutiae.Add(new[] { ((record[pos] & 0x3F) << 8) | record[pos + 1], ((record[pos + 2] & 0x3F) << 8) | record[pos + 3], record[pos + 4] * 2 });
                if (pos + 2 <= record.Length)
                    pos += 2 + ((record[pos] << 8) | record[pos + 1]);
            }
            return minutiae;
        }

        private static float Compare(List<int[]> a, List<int[]> b)
        {
            if (a.Count == 0 || b.Count == 0)
                return 0;
            int best = 0;
            foreach (var anchorA in a)
            {
                foreach (var anchorB in b)
                {
                    int turn = anchorB[2] - anchorA[2];
                    double cos = Math.Cos(turn * Math.PI / 180), sin = Math.Sin(turn * Math.PI / 180);
                    int matched = 0;
                    foreach (var m in a)
                    {
                        double dx = m[0] - anchorA[0], dy = m[1] - anchorA[1];
                        double x = anchorB[0] + dx * cos - dy * sin, y = anchorB[1] + dx * sin + dy * cos;
                        foreach (var n in b)
                        {
                            int angle = Math.Abs((m[2] + turn - n[2]) % 360 + 360) % 360;
                            if (Math.Abs(n[0] - x) <= DistanceTolerance && Math.Abs(n[1] - y) <= DistanceTolerance && Math.Min(angle, 360 - angle) <= AngleTolerance)
                            {
                                matched++;
                                break;
                            }
                        }
                    }
                    best = Math.Max(best, matched);
                }
            }
            return 100f * best * best / (a.Count * b.Count);
        }
    }
}
