using System.Collections.Generic;
using Evsator.Identity;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Matcher used with the AuthenTec scanner: its templates are ABS BIRs holding a minutiae
    /// record, compared as the default matcher does.
    /// </summary>
    internal class AuthenTecVerificationController : BaseVerificationController
    {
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
            var probe = IdentixNecVerificationController.ReadMinutiae(GetFmrs(new[] { fingerprint }, false, false)[0]);
            float score = 0;
            foreach (var fmr in GetFmrs(cbeffs, false, true))
                score = System.Math.Max(score, IdentixNecVerificationController.Compare(probe, IdentixNecVerificationController.ReadMinutiae(fmr)));
            return score;
        }
    }
}
