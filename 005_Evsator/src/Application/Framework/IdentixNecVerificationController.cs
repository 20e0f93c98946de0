using System;
using System.Collections.Generic;
using System.IO;
using Evsator.Application.Framework;
using Evsator.Application.Framework.IdxBioEngine6;
using Evsator.Application.Framework.IdxCommon;
using Evsator.Application.Framework.IdxMedia;
using BioEngine = Evsator.Application.Framework.IdxBioEngine6.IdxBioEngine6;
using Media = Evsator.Application.Framework.IdxMedia.IdxMedia;

namespace Evsator.Identity
{
    /// <summary>
    /// The default matcher: the Identix BioEngine, under the customer ID and licence string set on
    /// the controller, compares the captured image (the Identix plug-in's BMP) with each finger
    /// view of the card's records.
    /// </summary>
    internal class IdentixNecVerificationController : BaseVerificationController
    {
        public const float DefaultMatchThreshold = 30;

        private const int DotsPerInch = 500;

        public IdentixNecVerificationController(IApplicationFramework framework) : base(framework) { }

        public override string Matcher
        {
            get { return "Identix"; }
        }

        public override int DefaultThreshold
        {
            get { return (int)DefaultMatchThreshold; }
        }

        /// <summary>The computer ID that IdxCommon.dll works out, to which the customer ID and licence string are tied.</summary>
        public override string ComputerID
        {
            get { return IdxCommon.GetComputerID(); }
        }

        public override bool NeedsLicense
        {
            get { return true; }
        }

        /// <summary>Whether the engine accepts the licence; without the engine there is none.</summary>
        public override bool ValidLicense
        {
            get
            {
                try
                {
                    BioEngine.SetBioEngineLicense(CustomerID, LicenseString);
                    return true;
                }
                catch (IdxException)
                {
                    return false;
                }
                catch (DllNotFoundException)
                {
                    return false;
                }
            }
        }

        protected override float PerformAuthentication(ICollection<byte[]> cbeffs, byte[] fingerprint)
        {
            BioEngine.SetBioEngineLicense(CustomerID, LicenseString);
            IdxFingerVerifyHandle verifyHandle;
            BioEngine.CreateFingerVerifyHandle(out verifyHandle, 1);
            // The image library reads the image from a file.
            string imageFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".bmp");
            try
            {
                File.WriteAllBytes(imageFile, fingerprint);
                IdxImageHandle imageHandle;
                Media.CreateImageHandle(out imageHandle);
                try
                {
                    Media.ReadImageFile(imageHandle, imageFile);
                    float score = 0;
                    foreach (var fmr in GetFmrs(cbeffs, false, true))
                    {
                        float fmrScore;
                        BioEngine.VerifyFinger(verifyHandle, IdxTemplateType.AnsiIncits378, fmr, imageHandle, DotsPerInch, IdxFingerPosition.Unknown, IdxFingerImpression.LivePlain, out fmrScore);
                        score = Math.Max(score, fmrScore);
                    }
                    return score;
                }
                finally
                {
                    Media.DestroyImageHandle(imageHandle);
                }
            }
            finally
            {
                File.Delete(imageFile);
                BioEngine.DestroyFingerVerifyHandle(verifyHandle);
            }
        }
    }
}
